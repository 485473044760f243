/*
 * Abstract base for an answer's settings: marking options, minimum size, time limit, colours, and
 * an optional background image held as an ID into the file store reached through massStore.
 * Subclasses supply XML writing and reading, validation, cloning and the raw score in markExam,
 * and mark() caches that score in _mark. A background ID of uint.MaxValue means no image, and the
 * attachment helpers copy that image between stores. updateMeInStore raises saveMe, but only while
 * loading is false.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Xml;
using System.Xml.Serialization;
using stores;
using utils;
using System.Drawing.Imaging;

namespace examdata.client.examProperties
{
    public abstract class AnswerDetail : ITaltetraSerializer, ICloneable
    {
        public delegate void SaveHandler();
        public event SaveHandler saveMe;

        public void updateMeInStore()
        {
            // Skipping the event while loading is true keeps a subclass from triggering saves
            // while it is being filled from XML.
            if (!loading && saveMe!=null)
                saveMe();
        }

        #region Properties
        public bool ImplementsBackImage{ get { return this.implementsBackgroundImage; } }
        public int MarksPerItem { get { return _marksPerItem; } set { _marksPerItem = value; } } 
        public Size MinSize { get { return _MinSize; } set { _MinSize = value; } }
        public int TimeAllowed { get { return _timeAllowed; } set { _timeAllowed = value; } }
        public bool MarkLater { get { return _markLater; } set { _markLater = value; } }
        #endregion

        #region public implementation members
        public AnswerDetail(IExamMassStore p_massStore)
        {
            this.massStore = p_massStore;
        }

        public void setMark(int mark)
        {
            // Setting a mark clears MarkLater so that mark() returns this value instead of -2.
            _mark = mark;
            this.MarkLater = false; //if a mark was spec, then mark later is false!
        }
        /// <summary>
        /// Returns -2 while marking is deferred. A _mark of -1 or -2 means not yet computed, so
        /// markExam runs, and any other result is cached. If markExam itself returns -1 or -2, it
        /// runs again on every call.
        /// </summary>
        public int mark()
        {
            if (MarkLater)
                return -2;
            else
            {
                if (this._mark == -1 || this._mark == -2)
                {
                    this._mark = markExam();
                }
                
                return this._mark;
            }
        }
        public const string XML_AnswersTag = "Answers";
        public const string XML_AnsDetailTag = "Ans";

        public const string XML_MarksPerItemTag = "MarksPerItem";
        public const string XML_TimeAllowedTag = "TimeAllowed";
        public const string XML_MarkLaterTag = "MarkLater";
        public const string XML_CorrectTag = "Correct";
        public const string XML_UserTag = "User";
        public const string XML_MinSizeTag = "MinSize";
        public const string XML_BackImgTag = "BackImage";
        public const string XML_ForeColor = "ForeColor";
        public const string XML_BackColor = "BackColor";
        public const string XML_Mark ="Mark";
        public const string XML_NewLineList = "NewLineList";

        /// <summary>
        /// Writes the current background file from massStore's file store into the given store
        /// under the same ID.
        /// </summary>
        public virtual void saveAttachmentToStore(IFileStore iFileStore)
        {
            if(background!=uint.MaxValue)
                iFileStore.updateFile(background, massStore.getFileStore().getFileByID(background));
        }

        public virtual void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            if (background != uint.MaxValue)
            {
                // The original file is cloned and added to the target store, and background is
                // then pointed at the clone's new ID. After this call the image resolves through
                // that new ID.
                AttachmentItem orig = massStore.getFileStore().getFileByID(background);
                AttachmentItem clone = 
                    iFileStore.addFile( (AttachmentItem) orig.Clone());

                background = clone.GetID();
            }
        }

        public virtual bool containsAttachmentID(uint idx)
        {
            if(background==idx) return true;

            return false;
        }
        public virtual bool hasAttachments()
        {
            if (background != uint.MaxValue  )return true;
            return false;
        }
        public void setBackgroundImage(uint backgroundImageID)
        {
            this.background = backgroundImageID;
        }
        public uint getBackgroundImageID()
        {
            return this.background;
        }
        /// <summary>
        /// Returns null when there is no ID, when the file is not found, or when the file is not an
        /// image.
        /// </summary>
        public Image getBackgroundImage()
        {
            if (this.background != uint.MaxValue)
            {
                AttachmentItem at = this.massStore.getFileStore().getFileByID(this.background);
                if (at != null && at.AttachType.Equals(AttachmentType.IMAGE))
                {
                    return at.getImageObject();
                }
            }
            return null;
        }

        public abstract void XmlSerialize(XmlWriter writer);
        public abstract void GenerateXmlStudent(XmlWriter writer);
        public abstract void PopulateFromXmlSerializer(XmlReader reader);
        public abstract void PopulateFromXmlStudent(XmlReader reader);

        internal abstract ValidateResult Validate();

        public abstract object Clone();

        #endregion

        #region inherited members
        protected bool loading = false;
        protected abstract int markExam();

        public abstract int maxMarks();

        protected bool implementsBackgroundImage = true;

        public IExamMassStore massStore;

        protected int _marksPerItem;
        public string FontFamily { get; set; }
        public int FontSize { get; set; }

        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }

        #endregion

        #region member variables
        /// <summary>
        /// Starts at the shared default size that SetDefaults also restores.
        /// </summary>
        private Size _MinSize = StaticValues.minSize;

        protected int _mark = -1;
        protected bool _markLater = false;
        
        /// <summary>
        /// uint.MaxValue marks that no background image is set. Every attachment helper above
        /// checks for it.
        /// </summary>
        protected uint background = uint.MaxValue;

        private int _timeAllowed = -1;
        #endregion

        /// <summary>
        /// Copies the current theme font and colours and the default minimum size onto this answer.
        /// </summary>
        public void SetDefaults()
        {
            FontFamily = Theme.FontFamily;
            FontSize = Theme.FontSize;
            ForeColor = Theme.ForeColour;
            BackColor = Theme.BackColour;
            MinSize = StaticValues.minSize;
        }
    }
}
