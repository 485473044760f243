/*
 * Holds a question's text and the file-store IDs of its attachments, and fetches the files from
 * the mass store only when asked for them. Attachments are addressed by position for get, set and
 * remove, and by ID for add and lookup. XmlSerialize writes everything as attributes of one
 * QuestionDetail element, and PopulateFromXmlSerializer reads those attributes back. Question
 * hands it a subtree reader so that its read-to-end loop stops at this element.
 */
using System;
using System.Collections.Generic;
using System.Xml;//required for XmlSerialize
using utils;
using stores;

namespace examdata.client.examProperties
{
    [Serializable()]
    public class QuestionDetail : ITaltetraSerializer,System.ICloneable
    {
        public const String XML_ClassTag = "QuestionDetail";
        public const String XML_TextTag = "Text";
        public const String XML_AttachTag = "Attachments";

        private IExamMassStore massStore;

        /// <summary>
        /// List order is the attachment position used by the index-based methods. addAttachment
        /// keeps IDs unique, but setAttachment and list-based population do not check for
        /// duplicates.
        /// </summary>
        private List<uint> attachmentStoreIndexIds = new List<uint>();

        internal ValidateResult Validate()
        {
            // Null and empty text both fail; text made only of whitespace passes.
            if (String.IsNullOrEmpty(text))
            {
                return ValidateResult.MissingQuestionText;
            }
            else return ValidateResult.Good;

        }

        public string text { get; set; }

        public AttachmentItem getAttachment(int index)
        {
            // Resolves the stored ID through the store's file store on every call, so the store
            // must be set and the position must be in range.
            return massStore.getFileStore().getFileByID(attachmentStoreIndexIds[index]);
        }
        public uint getAttachmentID(int AIndex)
        {
            return attachmentStoreIndexIds[AIndex];
        }

        public List<AttachmentItem> getAttachmentlist()
        {
            List<AttachmentItem> list = new List<AttachmentItem>();
            for (int i = 0; i < attachmentStoreIndexIds.Count; i++)
            {
                list.Add(getAttachment(i));
            }
            return list;
        }

        public List<uint> getAttachmentIDs()
        {
            // Returns the live list rather than a copy, so changes made by the caller alter this
            // detail's attachments.
            return attachmentStoreIndexIds;
        }

        public void removeAttachment(int index)
        {
            attachmentStoreIndexIds.RemoveAt(index);
        }

        /// <summary>
        /// try and add an index to this to our attachment list
        /// </summary>
        /// <param name="attachID">index to add</param>
        /// <returns>true if successful (ie not already in list)</returns>
        public bool addAttachment(uint attachID)
        {
            //only add the file if not already within our list.
            if (!attachmentStoreIndexIds.Contains(attachID))
            {
                attachmentStoreIndexIds.Add(attachID);
                return true;
            }
            return false;
        }

        public void setAttachment(int Aid, uint fileIndex)
        {
            attachmentStoreIndexIds[Aid] = fileIndex;
        }

        public int getNumOfAttachments()
        {
            return attachmentStoreIndexIds.Count;
        }
        public QuestionDetail(IExamMassStore p_massStore, String text, List<uint> attach)
        {
            this.massStore = p_massStore;
            this.text = text;
            if (attach != null)
            {
                // The caller's list is kept as it is, not copied; a null list leaves the empty
                // default in place.
                attachmentStoreIndexIds = attach;
            }

        }

        public QuestionDetail(IExamMassStore p_massStore)
        {
            this.massStore = p_massStore;
        }

        
        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            // Text is always written as an attribute, while Attachments appears only when at least
            // one ID exists; a reader of such XML then keeps its default empty list.
            writer.WriteAttributeString(XML_TextTag, text);
            if (attachmentStoreIndexIds != null && attachmentStoreIndexIds.Count>0)
            {
                writer.WriteAttributeString(XML_AttachTag,SerializeHelper.getDelimitedStringFromuintList(attachmentStoreIndexIds));
            }
            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                if (reader.Name == XML_ClassTag)
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            Log.LogMessage("exam.questdetail", LogLevel.Developer, " {0}={1}", reader.Name, reader.Value);
                            switch (reader.Name)
                            {
                                case XML_TextTag:
                                    text = reader.Value;
                                    break;
                                case XML_AttachTag:
                                    // The parsed list replaces the whole list, discarding any IDs
                                    // added before population.
                                    attachmentStoreIndexIds = SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                    break;
                            }
                        }
                        reader.MoveToElement();
                    }
                }
            } while (reader.Read());
        }

        public object Clone()
        {
            QuestionDetail tmpQuestDetail = new QuestionDetail(this.massStore);
            // Copies the ID list so that edits to the clone's attachments do not reach the
            // original; the store reference is shared.
            tmpQuestDetail.attachmentStoreIndexIds = new List<uint>(this.attachmentStoreIndexIds.ToArray());

            tmpQuestDetail.text = this.text;
            return tmpQuestDetail;
        }


        internal bool containsAttachmentID(uint idx)
        {
            foreach(uint ids in attachmentStoreIndexIds)
            {
                if(idx==ids)
                {
                    return true;
                }
            }

            return false;
        }

        internal bool hasAttachments()
        {
            if(attachmentStoreIndexIds.Count>0)
            {
                return true;
            } 
            return false;
        }
    }
}
