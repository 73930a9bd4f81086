/*
 * Multiple-choice question whose answers are ItemArea regions drawn over images. The user answers
 * by choosing regions, stored as positions into the inherited answers list, and by clicking
 * points, kept in a separate list that is saved only when hotSpotMode is None. The store methods
 * carry each answer's image between file stores. XmlSerialize writes the settings, the correct
 * positions, the student data and then an Answers element of ItemArea children, and
 * PopulateFromXmlSerializer reads that layout back. Validate requires every region to be a polygon
 * of at least three points.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using stores;
using System.Drawing;

namespace examdata.client.examProperties.answers
{
    /// <summary> Multichoice question type with images
    ///  lets you click on the item areas</summary>
    public class HotSpot : MultiChoice
    {
        public HotSpot(IExamMassStore p_massStore) : base(p_massStore) 
        {
            this.SetDefaults();
        }

        /// <summary>
        /// Sets how regions are drawn; GenerateXmlStudent saves clicked points only when this is
        /// None.
        /// </summary>
        public HotspotDrawMode hotSpotMode { get; set; }

        public void addSelectedPoint(Point nPoint)
        {
            this._selectedPoint.Add(nPoint);
        }

        public int getSelectedPointCount()
        {
            return this._selectedPoint.Count;
        }

        /// <summary>
        /// Valid indexes are 0 to Count-1; any other index throws IndexOutOfRangeException.
        /// </summary>
        public Point getSelectedPoint(int index)
        {
            if (index < 0 || index > (this._selectedPoint.Count - 1))
            {
                throw new System.IndexOutOfRangeException("getSelectedPoint should be between 0 and " + this._selectedPoint.Count.ToString());
            }

            return this._selectedPoint[index];
        }

        public bool hasSelectedPoints()
        {
            return this._selectedPoint.Count > 0;
        }

        /// <summary>
        /// Point is a value type, so the first point with equal coordinates is removed.
        /// </summary>
        public void removeSelectedPoint(Point rPoint)
        {
            this._selectedPoint.Remove(rPoint);
        }

        /// <summary>
        /// After the base saves its attachments, each answer's image is copied from this question's
        /// own file store into the target under the same ID. Answers whose ImageID is
        /// UInt32.MaxValue have no image and are skipped.
        /// </summary>
        public override void saveAttachmentToStore(IFileStore iFileStore)
        {
            base.saveAttachmentToStore(iFileStore);
            foreach (Item a in this.answers)
            {
                if (a.ImageID != UInt32.MaxValue)
                {
                    iFileStore.updateFile(a.ImageID, this.massStore.getFileStore().getFileByID(a.ImageID));
                }
            }
        }
        /// <summary>
        /// Adds each answer image to the target store as a new file and sets the answer's ImageID
        /// to the ID the target assigns. storedMap maps old IDs to new ones so that answers sharing
        /// an image get one copy: two answers with image 5, stored as 12, both end up with 12.
        /// </summary>
        public override void AddAttachmentToStoreAsNew(IFileStore iFileStore)
        {
            base.AddAttachmentToStoreAsNew(iFileStore);
            Dictionary<uint, uint> storedMap = new Dictionary<uint,uint>();
            foreach (Item a in this.answers)
            {
                if (a.ImageID != UInt32.MaxValue)
                {
                    if (storedMap.ContainsKey(a.ImageID))
                    {
                        a.ImageID = storedMap[a.ImageID];
                    }
                    else
                    {
                        AttachmentItem oldAtt = this.massStore.getFileStore().getFileByID(a.ImageID);
                        AttachmentItem added = iFileStore.addFile((AttachmentItem)oldAtt.Clone());
                        storedMap.Add(a.ImageID, added.GetID());
                        a.ImageID = added.GetID();
                    }
                }
            }
        }

        /// <summary>
        /// Scores the chosen positions the same way as GeneralAnswer: -2 when marked later,
        /// otherwise AnswerUtils.mark. Clicked points play no part in the score.
        /// </summary>
        protected override int markExam()
        {
            if (this.MarkLater)
                return -2;

            return AnswerUtils.mark(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }

        /// <summary>
        /// An empty answer list fails first. The foreach casts every answer to ItemArea, so a plain
        /// Item in the list throws InvalidCastException. A null or empty region, which the ItemArea
        /// setter allows, fails here as having fewer than three points.
        /// </summary>
        internal override ValidateResult Validate()
        {
            if (this.answers.Count < 1)
                return ValidateResult.MissingAnAnswer;

            foreach (ItemArea it in this.answers)
            {
                if (it.selectArea == null || it.selectArea.Length < 3)
                    return ValidateResult.MissingAnAnswer;
            }

            if (!this.MarkLater && this.correctAnswers.Count == 0)
                return ValidateResult.MissingCorrectAnswer;

            return ValidateResult.Good;
        }

        /// <summary>
        /// Restricts the MultiChoice overload to ItemArea, so a region is added with its correct
        /// flag in one call.
        /// </summary>
        public void addAnswer(ItemArea answer, int index, bool isCorrect)
        {
            base.addAnswer(answer, index, isCorrect);
        }

        /// <summary>
        /// Hides the base getAnswer with a typed version; a non-ItemArea at pos throws
        /// InvalidCastException.
        /// </summary>
        public ItemArea getAnswer(int pos)
        {
            return (ItemArea)base.getAnswer(pos);
        }

        public const string XML_ClassTag = "HotSpot";
        public const string XML_HotSpotMode = "HSDrawMode";
        public const string XML_UserPoint = "UserPoint";

        /// <summary>
        /// Clicked points, kept apart from the position-based user answers.
        /// </summary>
        private List<Point> _selectedPoint = new List<Point>();

        /// <summary>
        /// The mark is written only once it is a real score. User choices are written as
        /// comma-separated positions, e.g. picks 2 and 0 give "2,0". Clicked points are written
        /// only when hotSpotMode is None and at least one exists.
        /// </summary>
        public override void GenerateXmlStudent(System.Xml.XmlWriter writer)
        {
            if (this._mark != StaticValues.MARK_UNANSWERED && this._mark != StaticValues.MARK_NEEDSMARKING)
                writer.WriteAttributeString(XML_Mark, this._mark.ToString());
            if (this.userSelected.Count > 0)
            {
                StringBuilder notUsed = new StringBuilder();
                foreach (int i in this.userSelected)
                {
                    if (notUsed.Length > 0)
                        notUsed.Append(',');
                    notUsed.Append(i);
                }
                writer.WriteAttributeString(XML_UserTag, notUsed.ToString());
            }

            if (this.hotSpotMode == HotspotDrawMode.None)
                if (this._selectedPoint != null)
                {
                    if (this._selectedPoint.Count > 0)
                    {
                        writer.WriteAttributeString(XML_UserPoint, utils.SerializeHelper.getDelimitedStringFromPointList(this._selectedPoint));
                    }
                }
        }

        /// <summary>
        /// Scans the input to its end. Each HotSpot element's user attributes replace the current
        /// choices and points instead of adding to them, and an empty value leaves the list
        /// cleared.
        /// </summary>
        public override void PopulateFromXmlStudent(XmlReader reader)
        {
            do
            {
                if (reader.Name == XML_ClassTag && reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        switch (reader.Name)
                        {
                            case XML_Mark:
                                setMark(Convert.ToInt32(reader.Value));
                                break;
                            case XML_UserTag:
                                this.userSelected.Clear();
                                if (reader.Value != null && reader.Value.Length > 0)
                                {
                                    this.userSelected.AddRange(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                }
                                break;
                            case XML_UserPoint:
                                this._selectedPoint.Clear();
                                if (reader.Value != null && reader.Value.Length > 0)
                                {
                                    this._selectedPoint.AddRange(utils.SerializeHelper.getPointListFromDelimitedString(reader.Value));
                                }
                                break;
                            default:
                                break;
                        }
                    }
                    reader.MoveToElement();
                }
            } while (reader.Read());
        }

        /// <summary>
        /// XmlWriter accepts attributes only before any child content. So every attribute,
        /// including those from GenerateXmlStudent, is written before the Answers child element is
        /// opened.
        /// </summary>
        public override void XmlSerialize(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_HotSpotMode, this.hotSpotMode.ToString());
            writer.WriteAttributeString(XML_MarkLaterTag, this._markLater.ToString());
            writer.WriteAttributeString(XML_MarksPerItemTag, this._marksPerItem.ToString());
            writer.WriteAttributeString(XML_TimeAllowedTag, this.TimeAllowed.ToString());
            writer.WriteAttributeString(XML_MinSizeTag, this.MinSize.Width.ToString() + "," + this.MinSize.Height.ToString());
            writer.WriteAttributeString(XML_MaxSelectTag, this._maxToSelect.ToString());
            utils.SerializeHelper.XMLSerializeColorAsAttrib(this.BackColor, XML_BackColor, writer);
            utils.SerializeHelper.XMLSerializeColorAsAttrib(this.ForeColor, XML_ForeColor, writer);

            // UInt32.MaxValue means no background image, so the attribute is left out and reading
            // leaves the background as it was.
            if (this.background != UInt32.MaxValue)
                writer.WriteAttributeString(XML_BackImgTag, this.background.ToString());

            // Store the correct Integer Index answers
            if (this.correctAnswers.Count > 0)
            {
                StringBuilder correctString = new StringBuilder();

                foreach (int i in this.correctAnswers)
                {
                    if (correctString.Length > 0)
                        correctString.Append(',');
                    correctString.Append(i);
                }

                writer.WriteAttributeString(XML_CorrectTag, correctString.ToString());
            }

            // Store student info if there is any available
            this.GenerateXmlStudent(writer);

            // Answers are wrapped in an Answers element only when there are any, and each ItemArea
            // writes its own child element.
            if (this.answers.Count > 0)
            {
                writer.WriteStartElement(XML_AnswersTag);

                foreach (ItemArea it in this.answers)
                    it.XmlSerialize(writer);


                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        /// <summary>
        /// Walks the whole input: settings come from the HotSpot element's attributes, and each
        /// ItemArea found in the Answers subtree becomes a new answer. Correct positions are
        /// appended to the current list, while user choices and points replace theirs.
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
                                    case XML_HotSpotMode:
                                        this.hotSpotMode = (HotspotDrawMode)Enum.Parse(typeof(HotspotDrawMode), reader.Value);
                                        break;
                                    case XML_MarkLaterTag:
                                        this._markLater = Convert.ToBoolean(reader.Value);
                                        break;
                                    case XML_Mark:
                                        setMark(Convert.ToInt32(reader.Value));
                                        break;
                                    case XML_TimeAllowedTag:
                                        this.TimeAllowed = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_MarksPerItemTag:
                                        this._marksPerItem = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_BackImgTag:
                                        this.background = UInt32.Parse(reader.Value);
                                        break;
                                    case XML_MinSizeTag:
                                        string[] minSz = reader.Value.Split(new char[] { ',' });
                                        if (minSz.Length > 1)
                                            this.MinSize = new Size(Convert.ToInt32(minSz[0]), Convert.ToInt32(minSz[1]));
                                        break;
                                    case XML_CorrectTag:
                                        if (reader.Value.Length > 0)
                                            this.correctAnswers.AddRange((utils.SerializeHelper.getIntListFromDelimitedString(reader.Value)));
                                        break;
                                    case XML_UserTag:
                                        this.userSelected.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                        {
                                            this.userSelected.AddRange(utils.SerializeHelper.getIntListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case XML_UserPoint:
                                        this._selectedPoint.Clear();
                                        if (reader.Value != null && reader.Value.Length > 0)
                                        {
                                            this._selectedPoint.AddRange(utils.SerializeHelper.getPointListFromDelimitedString(reader.Value));
                                        }
                                        break;
                                    case XML_MaxSelectTag:
                                        this._maxToSelect = Convert.ToInt32(reader.Value);
                                        break;
                                    case XML_BackColor:
                                        this.BackColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    case XML_ForeColor:
                                        this.ForeColor = utils.SerializeHelper.XMLDeserializeColorFromString(reader.Value);
                                        break;
                                    default:
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case XML_AnswersTag:
                        // ReadSubtree confines the nested loop to the Answers element. Disposing
                        // it leaves the outer reader on that element's end, so the outer Read
                        // continues after it.
                        using (XmlReader subtee = reader.ReadSubtree())
                        {
                            while (subtee.Read())
                            {
                                // Each element named ItemArea becomes a new region that reads its
                                // own attributes.
                                if (subtee.Name == "ItemArea")
                                {
                                    ItemArea a = new ItemArea(this.massStore);
                                    a.PopulateFromXmlSerializer(subtee);
                                    this.answers.Add(a);
                                }
                            }
                        }
                        break;

                    default:
                        break;
                }
            } while (reader.Read());
        }

        /// <summary>
        /// Initializer values replace what the constructor and SetDefaults set, and the three lists
        /// go through StaticValues.DeepCopy. The clicked-point list is not among the copied
        /// members, so the copy starts with its own empty list.
        /// </summary>
        public override object Clone()
        {
            return new HotSpot(this.massStore)
            {
                _mark = this._mark,
                _markLater = this._markLater,
                _marksPerItem = this._marksPerItem,
                _maxToSelect = this._maxToSelect,
                answers = StaticValues.DeepCopy(this.answers),
                correctAnswers = StaticValues.DeepCopy(this.correctAnswers),
                userSelected = StaticValues.DeepCopy(this.userSelected),
                hotSpotMode = this.hotSpotMode,
                BackColor = this.BackColor,
                background = this.background,
                FontFamily = this.FontFamily,
                FontSize = this.FontSize,
                ForeColor = this.ForeColor,
                implementsBackgroundImage = this.implementsBackgroundImage,
                MinSize = this.MinSize,
                TimeAllowed = this.TimeAllowed
            };
        }


        
    }
}
