using System;
using System.Collections.Generic;
using System.Drawing;
using System.Xml;
using examdata.client;
using examdata.client.examProperties.answers;
using utils;
using stores;

namespace examdata.client.examProperties
{
    /// <summary>
    /// A place to store any sorts of values
    /// </summary>
    public abstract class AnswerDetail : utils.ITaltetraSerializer, System.ICloneable
    {
        #region xml constants
        public const string XML_AnswersTag = "Answers";
        public const string XML_AnsDetailTag = "Ans";//only here for backwards compatibility
        public const string XML_MarksPerItemTag = "MarksPerItem";
        public const string XML_TimeAllowedTag = "TimeAllowed";
        public const string XML_MarkLaterTag = "MarkLater";
        public const string XML_CorrectTag = "Correct";
        public const string XML_UserTag = "User";
        public const string XML_MinSizeTag = "MinSize";
        public const string XML_BackImgTag = "BackImage";
        public const string XML_ForeColor = "ForeColor";
        public const string XML_BackColor = "BackColor";
        public const string XML_Mark = "Mark";
        public const string XML_NewLineList = "NewLineList";
        
        #endregion

        /// <summary>
        /// While true, updateMeInStore raises no save event, so setters called during a load do not
        /// write back half-read state.
        /// </summary>
        protected bool loading;
        public IExamMassStore massStore;

        public AnswerDetail(IExamMassStore p_massStore)
        {
            this.massStore = p_massStore;
        }

        #region events
        /// <summary>
        /// Raised by updateMeInStore to ask the owner to persist this answer; the handler takes no
        /// arguments, so listeners read the answer itself.
        /// </summary>
        public delegate void SaveHandler();
        private SaveHandler saveHandlers;
        public event SaveHandler saveMe
        {
            // Lock-free add: retries the combine until no other thread has swapped the delegate in
            // between, so concurrent subscribers are never lost.
            add
            {
                SaveHandler wasSetTo;
                SaveHandler setTo;
                do
                {
                    wasSetTo = saveHandlers;
                    setTo = (SaveHandler)System.Delegate.Combine(wasSetTo, value);
                }
                while(wasSetTo != System.Threading.Interlocked.CompareExchange(ref saveHandlers, setTo, wasSetTo));

            }
            // Lock-free remove, mirroring add; removing a handler that was never added leaves the
            // list unchanged.
            remove
            {
                SaveHandler wasSetTo;
                SaveHandler setTo;
                do
                {
                    wasSetTo = saveHandlers;
                    setTo = (SaveHandler)System.Delegate.Remove(wasSetTo, value);
                }
                while (wasSetTo != System.Threading.Interlocked.CompareExchange(ref saveHandlers, setTo, wasSetTo));

            }
        }

        /// <summary>
        /// Does nothing while loading or when no handler is attached.
        /// </summary>
        public void updateMeInStore()
        {
            if(!loading)
            {
                // The field is read twice, so an unsubscribe on another thread between the check
                // and the call could leave it null.
                if (this.saveHandlers != null)
                    this.saveHandlers();
            }
        }

        #endregion

        #region Marks
        /// <summary>
        /// A method to calculate the mark.
        /// </summary>
        /// <returns>A mark between 0 and 100: if the mark = -1, it was not marked, so return that
        /// if the mark = -2, is must be marked later, so return that</returns>
        protected abstract int markExam();
        public abstract int maxMarks();

        protected int _marksPerItem = 0;
        public int MarksPerItem
        {
            get
            {
                return _marksPerItem;
            }
            set
            {
                _marksPerItem = value;
            }

        }

        private Size _MinSize = StaticValues.minSize;
        public Size MinSize
        {
            get{ return _MinSize;}
            set{_MinSize = value;}
        }

        /// <summary>
        /// -1 means not yet marked and -2 means must be marked later; mark() treats both as
        /// "compute again".
        /// </summary>
        protected int _mark = -1;
        /// <summary>
        /// A stored mark counts as final, so setting one clears MarkLater; otherwise mark() would
        /// keep returning -2.
        /// </summary>
        public void setMark(int mark)
        {
            _mark = mark;
            this.MarkLater = false;
        }

        /// <summary>
        /// Returns -2 while MarkLater is set; otherwise caches markExam's result, which is computed
        /// again only while the cache holds -1 or -2.
        /// </summary>
        public int mark()
        {
            if(MarkLater)//this is for when we know that something must be marked later, but the Mark has been reset, and the mark later is true.
                return StaticValues.MARK_NEEDSMARKING;
            if(_mark == StaticValues.MARK_UNANSWERED || _mark == StaticValues.MARK_NEEDSMARKING)//so we know that first time we check the marks
                this._mark = markExam();
            return this._mark;
        }

        protected bool _markLater = false; 
        public bool MarkLater
        {
            get{ return _markLater; }
            set{ _markLater = value;}
        }
      
        #endregion

        #region back image
        public bool ImplementsBackImage
        {
            get
            {
                return this.implementsBackgroundImage;
            }
        }
        /// <summary>
        /// Subclasses that cannot show a background image set this to false in their constructor.
        /// </summary>
        protected bool implementsBackgroundImage = true;//assume example question 1 does.

        /// <summary>
        /// uint.MaxValue means no background image; every image ID check in these classes uses the
        /// same sentinel.
        /// </summary>
        protected uint background = uint.MaxValue;
        
        public void setBackgroundImage(uint backgroundImageID)
        {
            this.background = backgroundImageID;
        }

        public uint getBackgroundImageID()
        {
            return this.background;
        }


        /// <summary>
        /// Gets the background image as an image object.
        /// </summary>
        /// <returns></returns>
        public Image getBackgroundImage()
        {
            // Returns null when no image is set, the ID is not in the file store, or the stored
            // file is not an image.
            if(this.background != uint.MaxValue)
            {
                AttachmentItem item = massStore.getFileStore().getFileByID(this.background);
                if (item != null)
                {
                    if (item.AttachType == AttachmentType.IMAGE)
                        return item.getImageObject();
                }
            }
            return null;

        }
        #endregion

        #region formatting options
        
        public string FontFamily { get; set; }
        public int FontSize { get; set; }
        public Color BackColor { get; set; } 
        public Color ForeColor { get; set; }

        /// <summary>
        /// Resets formatting and MinSize from the theme; constructors call it, and loading then
        /// overwrites whatever the XML supplies.
        /// </summary>
        public void SetDefaults()
        {
            this.FontFamily = Theme.FontFamily;
            this.FontSize = Theme.FontSize;
            this.ForeColor = Theme.ForeColour;
            this.BackColor = Theme.BackColour;
            this.MinSize = StaticValues.minSize;
        }

        /// <summary>
        /// -1 is the default, kept as is and written out unchanged by the serializers.
        /// </summary>
        private int _timeAllowed = -1;
        public int TimeAllowed
        {
            get
            {
                return this._timeAllowed;
            }
            set
            {
                this._timeAllowed = value;
            }
        }

        #endregion
        #region Attachment Related Stuff

        /// <summary>
        /// Copies the background file into the given store under the same ID.
        /// </summary>
        public virtual void saveAttachmentToStore(IFileStore iFileStore)
        {
            if(this.background != uint.MaxValue)
                iFileStore.updateFile(this.background, this.massStore.getFileStore().getFileByID(this.background));
        }

        /// <summary>
        /// Adds a copy of the background file to the given store and repoints this answer at the
        /// new ID. A background ID missing from the source store gives a null item, and the Clone
        /// call then throws.
        /// </summary>
        public virtual void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            if(this.background != uint.MaxValue)
            {
                AttachmentItem item = this.massStore.getFileStore().getFileByID(this.background);
                AttachmentItem newItem = iFileStore.addFile(item.Clone());
                this.background = newItem.GetID();
            }
        }

        /// <summary>
        /// Only the background is checked here; DragDrop overrides this to search its item lists
        /// too.
        /// </summary>
        public virtual bool containsAttachmentID(uint idx)
        {
            if(this.background == idx)
                return true;
            return false;
        }

        public virtual bool hasAttachments()
        {
            if(this.background != uint.MaxValue)
                return true;
            return false;
        }

        #endregion

        /// <summary>
        /// To be implemented by classes derived from this.  It is an abstract method
        /// which is implemented my the derived class.  For use by students taking the exam.
        /// generates the XML for an answer for this question.  That is, this will be placed within a tag
        /// that represents the question, and contain just the data concerning the answer.
        /// </summary>
        /// <param name="writer "> an xmlwriter containing where to write to.</param>
        public abstract void GenerateXmlStudent(XmlWriter writer);

        /// <summary>
        /// To be implemented by classes derived from this.  It is an abstract method
        /// which is implemented my the derived class.  The fastest way to populate
        /// a QuestionField from XML information.  Should only be used by students taking
        /// the exam. 
        /// </summary>
        public abstract void PopulateFromXmlStudent(XmlReader reader);


        /// <summary>
        /// To be implemented by classes derived from this.  For use by examiners,
        /// this should produce an xml of all the data needed to store in the server.
        /// </summary>
        /// <param name="writer"></param>
        public abstract void XmlSerialize(XmlWriter writer);

        /// <summary>
        /// To be implemented by classes derived from this.  For use by examiners,
        /// this should take the right amount of xml to produce a StoryBoard Question Field
        /// from the xml that is produced from the method XmlSerialize.
        /// </summary>
        /// <param name="reader"></param>
        public abstract void PopulateFromXmlSerializer(XmlReader reader);


        /// <summary>
        /// Abstract method for checking that all the answers are there.
        /// </summary>
        /// <returns></returns>
        internal abstract ValidateResult Validate();

        #region IClonable
        /// <summary>
        /// To be overridden by each of the AnswerDetail to deep copy.
        /// </summary>
        /// <returns></returns>
        public abstract object Clone();
        #endregion
    }
}
