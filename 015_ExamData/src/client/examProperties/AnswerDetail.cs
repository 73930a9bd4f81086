using System;
using System.Xml;
using System.Drawing;

using utils;


namespace examdata.client.examProperties
{
    public abstract class AnswerDetail : ITaltetraSerializer, ICloneable
    {
        #region Data / Properties

        #region Constant Strings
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
        public const string XML_Mark = "Mark";
        public const string XML_NewLineList = "NewLineList";
        #endregion

        #region Member Variables
        protected bool loading = false;

        public stores.IExamMassStore massStore;
        
        //Number of marks each correctly answered item gives the user
        //If value = 0 then you should mark the user as correct only if all items
        // are done successfully, otherwise atleast 'XX' need to be done right
        // to be correct
        protected int _marksPerItem = StaticValues.MARKSPERITEM_ALLNEEDED; 

        private Size _MinSize = StaticValues.minSize;

        /// <summary>
        /// The mark that this answer has. A mark of -1 denotes that it hasn't been marked yet
        /// and should be re-mark upon request
        /// </summary>
        protected int _mark = StaticValues.MARK_UNANSWERED;

        /// <summary>
        /// Specifies if a mark has been configured for marking later
        /// by the teacher
        /// </summary>
        protected bool _markLater = false;

        /// <summary>
        /// The background wallpaper of the question
        /// </summary>
        protected uint background = StaticValues.Stores_nullID;

        /// <summary>
        /// The amount of time needed for this question. -1 denotes unlimited time
        /// </summary>
        private int _timeAllowed = StaticValues.TIMING_UNLIMITED_RECORD;

        public event SaveHandler saveMe;
        public delegate void SaveHandler();

        #endregion

        #region Properties

        public bool ImplementsBackImage { get { return implementsBackgroundImage; } }
        protected bool implementsBackgroundImage = true;

        /// <summary>
        /// Number of marks each correctly answered item gives the user.
        /// If value = 0 then you should mark the user as correct only if all items are
        /// done successfully, otherwise atleast 'XX' need to be done right to be correct.
        /// </summary>
        public int MarksPerItem { get { return this._marksPerItem; } set { this._marksPerItem = value; } }

        /// <summary>
        /// The minimum size this AnswerMatch control must be to display all items correctly
        /// </summary>
        public Size MinSize { get { return _MinSize; } set { this._MinSize = value; } }

        /// <summary>
        /// The amount of time allowed for this question. -1 denotes unlimited time.
        /// </summary>
        public int TimeAllowed { get { return _timeAllowed; } set { this._timeAllowed = value; } }
        #endregion

        #region Abstract Methods
        protected abstract int markExam();
        public abstract int maxMarks();

        public abstract void XmlSerialize(XmlWriter writer);

        public abstract void GenerateXmlStudent(XmlWriter writer);

        public abstract void PopulateFromXmlSerializer(XmlReader reader);
        public abstract void PopulateFromXmlStudent(XmlReader reader);

        internal abstract ValidateResult Validate();

        public abstract object Clone();
        #endregion

        #region Concrete Methods
        public void setMark(int mark) { _mark = mark; MarkLater = false; }
        public int mark() 
        {
            if(MarkLater) return StaticValues.MARK_NEEDSMARKING; // allows marking to take longer than we can poll ie do manual marking
            if (_mark == StaticValues.MARK_UNANSWERED || _mark == StaticValues.MARK_NEEDSMARKING) // if not marked already mark it, server might mark before opening teacher page
            {
                _mark = markExam();
            }
            return _mark; 
        }

        public bool MarkLater { get { return _markLater; } set { _markLater = value; } }

        /// <summary>
        /// Background of this question.
        /// Set to StaticValues.Stores_nullID to denote no background
        /// </summary>
        public void setBackgroundImage(uint backgroundImageID) { this.background = backgroundImageID; }

        /// <summary>
        /// Background of this question.
        /// StaticValues.Stores_nullID denotes no background
        /// </summary>
        public uint getBackgroundImageID() { return this.background; }

        /// <summary>
        /// Retrieves the background image for this answer.
        /// Returns 'null' if no image is set
        /// </summary>
        public Image getBackgroundImage() { 
            if (this.background != StaticValues.Stores_nullID)
            {
                AttachmentItem item;
                if ((item = this.massStore.getFileStore().getFileByID(this.background)) != null)
                {
                    if (item.AttachType == AttachmentType.IMAGE)
                        return item.getImageObject();
                }
            }

            return null; 
        }

        public virtual void saveAttachmentToStore(stores.IFileStore iFileStore)
        {
            if (this.background != StaticValues.Stores_nullID)
            {
                iFileStore.updateFile(background,this.massStore.getFileStore().getFileByID(background));
            }
        }
        public virtual void AddAttachmentToStoreAsNew(stores.IFileStore iFileStore)
        {
            if (this.background != StaticValues.Stores_nullID)
            {
                AttachmentItem item = this.massStore.getFileStore().getFileByID(background);
                AttachmentItem newItem = iFileStore.addFile((AttachmentItem)item.Clone());
                this.background = newItem.GetID();
            }
        }
        public virtual bool containsAttachmentID(uint idx)
        {
            if (this.background == idx) return true;

            return false;
        }

        public virtual bool hasAttachments()
        {
            if (this.background != StaticValues.Stores_nullID) return true;

            return false;
        }

        /// <summary>
        /// Raises saveMe so that this answer is saved in the store
        /// </summary>
        public void updateMeInStore()
        {
            if (!loading && saveMe != null)
            {
                saveMe();
            }
        }

        public string FontFamily { get; set; }

        public int FontSize { get; set; }

        public Color BackColor { get; set; }

        public Color ForeColor { get; set; }

        public void SetDefaults()
        {
            FontFamily = Theme.FontFamily; 
            FontSize = Theme.FontSize;
            ForeColor = Theme.ForeColour;
            BackColor = Theme.BackColour;
            MinSize = StaticValues.minSize;
        }
        #endregion

        public AnswerDetail(stores.IExamMassStore p_massStore) { this.massStore = p_massStore; }

        #endregion
    }
}
