/*
 * Models a multiple-choice answer: a list of Item choices, the indices of the correct ones and the
 * indices the student picked, all inherited from GeneralAnswer together with the mark and display
 * settings. Authoring adds choices through addAnswer, which can flag the new position as correct
 * within the MaxToSelect limit, and student picks go through addUserAnswer. XmlSerialize writes
 * one MultiChoice element holding the authoring attributes, then the student attributes from
 * GenerateXmlStudent, then an Answers child with one element per choice. PopulateFromXmlSerializer
 * reads that shape back, and PopulateFromXmlStudent reads only the mark and picks.
 */
using System;
using System.Xml;
using System.Text;
using System.Collections.Generic;
using System.Drawing;
using stores;
using utils;

namespace examdata.client.examProperties.answers
{
    [Serializable()]
    public class MultiChoice :GeneralAnswer , ITaltetraSerializer
    {
        public const String XML_ClassTag = "MultiChoice";
        public const String XML_MaxSelectTag = "MaxSelections";
        /// <summary>
        /// Limit on how many correct answers addCorrectAnswer accepts, where 0 means no limit.
        /// </summary>
        protected int _maxToSelect;

        public int MaxToSelect
        {
            get { return _maxToSelect; }
            // Both branches store the value, so any number is kept. A negative limit makes
            // addCorrectAnswer refuse every index, since the limit can never be at least Count+1.
            set{
               
                if(value==0){
                    this._maxToSelect=0;
                    return;
                }
                this._maxToSelect = value;
            }
        }
        public MultiChoice(IExamMassStore p_massStore) : base(p_massStore){
            SetDefaults();
        }
        /// <summary>
        /// The result of addCorrectAnswer is discarded, so a correct flag that goes over
        /// MaxToSelect is dropped without any signal.
        /// </summary>
        public virtual void addAnswer(Item answer, int position, bool isCorrect)
        {
            base.addAnswer(answer, position);
            if (isCorrect)
                this.addCorrectAnswer(position);
        }
        /// <summary>
        /// Accepts indices from 0 to answers.Count inclusive. With MaxToSelect 2 and two correct
        /// answers already stored, the check is 2 &gt;= 3, which fails, so it returns false. An
        /// index already present returns true without being added again, but only when the limit
        /// check passes first.
        /// </summary>
        public bool addCorrectAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > this.answers.Count)
            {
                throw new System.IndexOutOfRangeException("position must be within range 0 to " + (this.answers.Count));
            }
            bool canAnswerBeAdded=false;
            if (this.MaxToSelect ==0){
               canAnswerBeAdded =true; 
            }
            else if (this.MaxToSelect >= this.correctAnswers.Count+1){
                canAnswerBeAdded = true;
            }

            if (canAnswerBeAdded) {   
                if (!this.correctAnswers.Contains(ansInd))
                    this.correctAnswers.Add(ansInd);
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Accepts indices from 0 to answers.Count inclusive and ignores repeats. MaxToSelect is
        /// not applied to student picks.
        /// </summary>
        public void addUserAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > this.answers.Count)
            {
                throw new System.IndexOutOfRangeException("position must be within range 0 to " + (this.answers.Count - 1));
            }
            if (!this.userSelected.Contains(ansInd))
                this.userSelected.Add(ansInd);
        }

        /// <summary>
        /// Checks the base attachments first, then each choice's image. Passing uint.MaxValue
        /// matches any choice without an image, since that is the value meaning no image.
        /// </summary>
        public override bool containsAttachmentID(UInt32 idx)
        {
            if (base.containsAttachmentID(idx)) return true;
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID == idx)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// True when the base reports an attachment or any choice has an image ID other than
        /// uint.MaxValue.
        /// </summary>
        public override bool hasAttachments()
        {
            if (base.hasAttachments()) return true;
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID != uint.MaxValue) return true;
            }
            return false;
        }
        /// <summary>
        /// After the base call, pushes each choice's image from this question's own mass store into
        /// iFileStore under the same ID.
        /// </summary>
        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
           
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID != uint.MaxValue) 
                {
                   
                    iFileStore.updateFile(iItem.ImageID, this.massStore.getFileStore().getFileByID(iItem.ImageID));
                }
            }
        }

        /// <summary>
        /// Copies each distinct choice image into iFileStore as a new file and rewrites the
        /// choices' ImageID to the new IDs. Afterwards the choices refer to iFileStore's IDs rather
        /// than the original store's. alreadySaved ensures that choices sharing an image are copied
        /// only once.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            Dictionary<uint, uint> alreadySaved = new Dictionary<uint, uint>();
            foreach (Item iItem in this.answers)
            {
                if (iItem.ImageID != uint.MaxValue)
                {
                    if (alreadySaved.ContainsKey(iItem.ImageID))
                    {
                        iItem.ImageID = alreadySaved[iItem.ImageID];
                    }
                    else
                    {
                        AttachmentItem newAI = this.massStore.getFileStore().getFileByID(iItem.ImageID);
                        AttachmentItem savedItem = iFileStore.addFile(newAI.Clone());
                        alreadySaved.Add(iItem.ImageID, savedItem.GetID());
                        iItem.ImageID = savedItem.GetID();
                    }
                }
            }
        }

        /// <summary>
        /// Writes only attributes, so it must be called while an element start is open. The mark is
        /// omitted while it holds either sentinel, and picks are joined with commas, for example
        /// [1, 3] becomes "1,3".
        /// </summary>
        public override void GenerateXmlStudent(XmlWriter writer)
        {
            if (this._mark != StaticValues.MARK_UNANSWERED && this._mark != StaticValues.MARK_NEEDSMARKING) 
                    {writer.WriteAttributeString(GeneralAnswer.XML_Mark, this._mark.ToString());}
            if (this.userSelected.Count > 0)
            {
                    StringBuilder sb = new StringBuilder();
                    foreach (int answerSub in this.userSelected)
                    {
                        if (sb.Length > 0) sb.Append(',');
                        sb.Append(answerSub);
                    }
                    writer.WriteAttributeString(GeneralAnswer.XML_UserTag, sb.ToString());
            }
         }
        /// <summary>
        /// Visits every remaining node and reads the mark and picks from each MultiChoice element.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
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
                                switch (reader.Name)
                                {
                                  
                                    case GeneralAnswer.XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;

                                    case GeneralAnswer.XML_UserTag:
                                        // Picks are appended to whatever userSelected already
                                        // holds, without clearing it first.
                                        if (reader.Value.Length > 0) this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                }
            } while (reader.Read());
            
        }
        /// <summary>
        /// Writes everything as attributes of one MultiChoice element before the Answers child,
        /// including the student attributes from GenerateXmlStudent, because attributes cannot be
        /// added once child content starts.
        /// </summary>
        public override void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
             
                    writer.WriteAttributeString(GeneralAnswer.XML_MarkLaterTag, _markLater.ToString());
                     writer.WriteAttributeString(GeneralAnswer.XML_MarksPerItemTag, _marksPerItem.ToString());
                    writer.WriteAttributeString(GeneralAnswer.XML_TimeAllowedTag, TimeAllowed.ToString());
                    writer.WriteAttributeString(GeneralAnswer.XML_MinSizeTag, this.MinSize.Width + "," + this.MinSize.Height);
                    writer.WriteAttributeString(MultiChoice.XML_MaxSelectTag, _maxToSelect.ToString());

                    // save colors
                    SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, GeneralAnswer.XML_BackColor, writer);
                    SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, GeneralAnswer.XML_ForeColor, writer);

                    if ( correctAnswers.Count > 0)
                    {
                        StringBuilder sb = new StringBuilder();
                        foreach (int answerSub in correctAnswers)
                        {
                            if (sb.Length > 0) sb.Append(',');
                            sb.Append(answerSub);
                        }
                        writer.WriteAttributeString(GeneralAnswer.XML_CorrectTag, sb.ToString());
                    }
                    if (background != uint.MaxValue)
                        writer.WriteAttributeString(GeneralAnswer.XML_BackImgTag, background.ToString());
                    GenerateXmlStudent(writer);
                    if (this.answers.Count > 0)
                    {
                        writer.WriteStartElement(GeneralAnswer.XML_AnswersTag);
                        foreach (Item iItem in this.answers) iItem.XmlSerialize(writer);
                        
                        writer.WriteEndElement();
                    }
                    writer.WriteEndElement();

        }
        /// <summary>
        /// Reads what XmlSerialize writes. Attributes it does not recognise are skipped, and
        /// malformed numbers or booleans make Convert or Parse throw.
        /// </summary>
        public override void PopulateFromXmlSerializer(XmlReader reader)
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
                                switch (reader.Name)
                                { 
                                    case GeneralAnswer.XML_MarkLaterTag:
                                        this._markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_Mark:
                                        this.setMark(Convert.ToInt32(reader.Value));
                                        break;

                                    case GeneralAnswer.XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_BackImgTag:
                                        this.background = UInt32.Parse(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_MinSizeTag:
                                        // "200,150" gives Size(200,150). A value with fewer than
                                        // two parts leaves MinSize unchanged.
                                        String[] wh = reader.Value.Split(new char[] { ',' });
                                        if (wh.Length > 1)
                                        {
                                            this.MinSize = new Size(Convert.ToInt32(wh[0]), Convert.ToInt32(wh[1]));
                                        }
                                        break;
                                    case GeneralAnswer.XML_CorrectTag:
                                        // Correct and picked indices are appended to the existing
                                        // lists, not used to replace them.
                                        if (reader.Value.Length > 0) this.correctAnswers.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case GeneralAnswer.XML_UserTag:
                                        if (reader.Value.Length > 0) this.userSelected.AddRange(SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        break;
                                    case XML_MaxSelectTag:
                                        this._maxToSelect=Convert.ToInt32(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_BackColor:
                                        this.BackColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case GeneralAnswer.XML_ForeColor:
                                        this.ForeColor = SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    
                                }

                            }
                            reader.MoveToElement();
                        }
                        break;

                    case GeneralAnswer.XML_AnswersTag:
                        {
                            // The subtree reader keeps the choice parsing inside Answers. When it
                            // is disposed, the outer reader sits on Answers' end tag and the outer
                            // loop carries on from there.
                            using (XmlReader xr = reader.ReadSubtree())
                            {
                                while (xr.Read())
                                {
                                    switch (xr.Name)
                                    {
                                        // Only elements named exactly Item are read as choices, so
                                        // ItemLocation and ItemArea children are skipped by this
                                        // reader.
                                        case Item.XML_ClassTag:
                                            {
                                                Item answer = new Item(this.massStore);
                                                answer.PopulateFromXmlSerializer(xr);
                                                this.answers.Add(answer);

                                                break;
                                            }
                                    }
                                }
                            }
                        }
                        break;

                }
            } while (reader.Read());

    }
        /// <summary>
        /// Copies the settings and the lists through StaticValues.DeepCopy into a new instance that
        /// uses the same mass store.
        /// </summary>
        public override object Clone()
        {
            MultiChoice newChoice = new MultiChoice(this.massStore);
            newChoice._mark = this._mark;
            newChoice._markLater = this._markLater;
            newChoice._marksPerItem = this._marksPerItem;
            newChoice._maxToSelect = this._maxToSelect;
            newChoice.answers = StaticValues.DeepCopy(this.answers);
            newChoice.correctAnswers = StaticValues.DeepCopy(this.correctAnswers);
            newChoice.userSelected = StaticValues.DeepCopy(this.userSelected);
            newChoice.BackColor = this.BackColor;
            newChoice.background = this.background;
            newChoice.FontFamily = this.FontFamily;
            newChoice.FontSize = this.FontSize;
            newChoice.ForeColor = this.ForeColor;
            newChoice.implementsBackgroundImage = this.implementsBackgroundImage;
            newChoice.MinSize = this.MinSize;
            newChoice.TimeAllowed = this.TimeAllowed;
            return newChoice;
        }

        /// <summary>
        /// A multiple-choice question needs at least two choices, and at least one correct answer
        /// unless marking is deferred.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (this.answers.Count < 2) return ValidateResult.MissingAnAnswer;
            if (!this.MarkLater && correctAnswers.Count == 0) return ValidateResult.MissingCorrectAnswer;
            return ValidateResult.Good;
        }
    }
}
