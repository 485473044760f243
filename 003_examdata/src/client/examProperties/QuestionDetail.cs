/*
 * Holds a question's text and a list of attachment IDs that point into the file store of the
 * owning mass store. Attachments are looked up by their position in the ID list and resolved
 * through that store on each request. The text and IDs are written out as attributes of one XML
 * element and read back from it. Cloning copies the ID list but keeps the same store.
 */
using System;
using System.Xml;
using stores;
using System.Collections.Generic;
using utils;
namespace examdata.client.examProperties
{
    [Serializable]
    public class QuestionDetail : ITaltetraSerializer, System.ICloneable
    {
        /// <summary>
        /// Used only to resolve attachment IDs into items. Clone passes it on unchanged, so the
        /// copy reads from the same store.
        /// </summary>
        IExamMassStore massStore;

        public const string XML_ClassTag = "QuestionDetail";
        public const string XML_TextTag = "Text";
        public const string XML_AttachTag = "Attachments";

        // list of attachment Ids
        private List<uint> attachmentStoreIndexIds = new List<uint>();

        /// <summary>
        /// Null or empty text fails validation, and nothing else is checked.
        /// </summary>
        internal ValidateResult Validate()
        {
            if (string.IsNullOrEmpty(text))
                return ValidateResult.MissingQuestionText;
            else
                return ValidateResult.Good;
        }

        public string text { get; set; }

        /// <summary>
        /// A non-null attach list is adopted as it is rather than copied, so later changes to it by
        /// the caller show up here. A null list keeps the empty list.
        /// </summary>
        public QuestionDetail(IExamMassStore p_massStore, string text, List<uint> attach)
        {
            this.massStore = p_massStore;
            this.text = text;
            if (attach != null)
                this.attachmentStoreIndexIds = attach;
        }

        public QuestionDetail(IExamMassStore p_massStore)
        {
            this.massStore = p_massStore;
        }

        /// <summary>
        /// index is a position in the ID list, not an ID. An index out of range throws
        /// ArgumentOutOfRangeException.
        /// </summary>
        public AttachmentItem getAttachment(int index)
        {
            return massStore.getFileStore().getFileByID(attachmentStoreIndexIds[index]);
        }

        public uint getAttachmentID(int AIndex)
        {
            return this.attachmentStoreIndexIds[AIndex];
        }

        public List<AttachmentItem> getAttachmentlist()
        {
            List<AttachmentItem> rList = new List<AttachmentItem>();
            for (int i = 0; i < attachmentStoreIndexIds.Count; i++)
            {
                rList.Add(getAttachment(i));
            }

            return rList;
        }

        /// <summary>
        /// Returns the live list, so changes made through it change this question.
        /// </summary>
        public List<uint> getAttachmentIDs()
        {
            return attachmentStoreIndexIds;
        }

        public void removeAttachment(int index)
        {
            attachmentStoreIndexIds.RemoveAt(index);
        }

        /// <summary>
        /// Duplicate IDs are refused and return false, which keeps each ID in the list at most
        /// once.
        /// </summary>
        public bool addAttachment(uint attachID)
        {
            if (!attachmentStoreIndexIds.Contains(attachID))
            {
                attachmentStoreIndexIds.Add(attachID);
                return true;
            }
            return false;
        }

        public void setAttachment(int Aid, uint fileIndex)
        {
            this.attachmentStoreIndexIds[Aid] = fileIndex;
        }

        public int getNumOfAttachments()
        {
            return attachmentStoreIndexIds.Count;
        }

        #region ITaltetraSerializer Members

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_TextTag, text);
            if (attachmentStoreIndexIds != null && attachmentStoreIndexIds.Count > 0)
            {
                // The Attachments attribute is left out when there are no IDs. Reading it back
                // then leaves the list empty.
                writer.WriteAttributeString(XML_AttachTag, SerializeHelper.getDelimitedStringFromuintList(attachmentStoreIndexIds));
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Reads until the reader is exhausted and takes attributes from every element named
        /// QuestionDetail. Unknown attributes are ignored.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                switch (reader.Name)
                {
                    case XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                Log.LogMessage("exam.questdetail", LogLevel.INFO, " {0}={1}", new object[] { reader.Name, reader.Value });
                                switch (reader.Name)
                                {
                                    case XML_TextTag:
                                        this.text = reader.Value;
                                        break;
                                    case XML_AttachTag:
                                        this.attachmentStoreIndexIds = SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                        break;
                                }
                            }
                            // Moves the reader back from the attributes to the element so that the
                            // next Read continues from there.
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
        }
        #endregion
        #region ICloneable Members

        /// <summary>
        /// The ID list is copied, so adding or removing attachments on the clone leaves the
        /// original as it was.
        /// </summary>
        public object Clone()
        {
            return new QuestionDetail(this.massStore) {
                attachmentStoreIndexIds = new List<uint>(attachmentStoreIndexIds.ToArray()),
                text = this.text
            };
        }

        #endregion

        internal bool containsAttachmentID(uint idx)
        {
            foreach (uint value in attachmentStoreIndexIds)
            {
                if (idx == value) return true;
            }
            return false;
        }

        internal bool hasAttachments()
        {
            if (attachmentStoreIndexIds.Count > 0) return true;
            return false;
        }
    }
}
