/*
 * Keeps a named list of grade bands for an exam, maps a mark to its band's name, and checks that
 * the bands cover every mark from 0 to at least 100 without gaps. Changes are flagged through
 * updateMeInStore and saved later on a thread-pool thread by UpdateGradeInStoreUIThreadSafe, which
 * does nothing unless the flag is set and a store was given. Saving writes the scheme element with
 * its name and id, then one child element per grade.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Xml;
using stores;
using utils;

namespace examdata.client.examProperties
{
    [Serializable]
    public class GradingScheme : ITaltetraSerializer
    {
        public const string XML_ClassTag = "GradingScheme";
        public const string XML_NameTag = "Name";

        public string Name
        {
            get;
            set;
        }


        public List<Grade> Grades = new List<Grade>();
        private bool ItemChanged;

        private IExamMassStore massStore;
        private uint myID;

        public GradingScheme(uint ID, IExamMassStore p_massStore)
        {
            myID = ID;
            massStore = p_massStore;
        }

        public GradingScheme(IExamMassStore p_massStore, XmlReader reader)
        {
            massStore = p_massStore;
            PopulateFromXmlSerializer(reader);
        }


        public uint GetID()
        {
            return myID;
        }


        public void SetID(uint val)
        {
            myID = val;
        }

        public bool changed
        {
            get
            {
                return ItemChanged;
            }
        }


        public void updateMeInStore()
        {
            ItemChanged = true;
        }


        /// <summary>
        /// The id is captured when the work is queued, and the handler runs on the pool thread, not
        /// the caller's.
        /// </summary>
        public void UpdateGradeInStoreUIThreadSafe(EventHandler eventHandler)
        {
            if (ItemChanged == true && massStore != null)
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(massStoreUpdateThread), new object[] { myID, eventHandler });
            }
        }

        private void massStoreUpdateThread(object obj)
        {
            if (obj is object[])
            {
                object[] dataArray = (object[])obj;
                // The flag is cleared before the store call, so a change flagged while this save
                // runs stays set for the next save.
                ItemChanged = false;
                if (dataArray[0] is uint)
                {
                    uint id = (uint)dataArray[0];
                    massStore.updateGrade(id, this);
                }

                // The handler is still called when the id slot held no uint and nothing was
                // stored.
                EventHandler eh = dataArray[1] as EventHandler;
                if (eh != null)
                    eh(this, new EventArgs());//notify the caller when the item save has finished
            }
        }


        /// <summary>
        /// Returns the first band in list order containing the mark, or null when none does, so
        /// with overlapping bands the earlier one wins.
        /// </summary>
        private Grade getGradeObj(int mark)
        {
            foreach (Grade g in Grades)
            {
                if (g.IsWithinGrade(mark))
                {
                    return g;
                }
            }
            return null;
        }

        public string getGradeString(int mark)
        {
            Grade g = getGradeObj(mark);
            if (g != null)
                return g.GradeName;
            else
                return null;
        }


        public void RemoveGrade(int mark)
        {
            Grades.Remove(getGradeObj(mark));
        }


        /// <summary>
        /// Refuses to add once the scheme already validates. That Validate call also sorts the
        /// list, which the scan below relies on. New bands are appended, so order is restored only
        /// by the next Validate. The Grade constructor throws when marklow exceeds markhigh.
        /// </summary>
        public bool AddGrade(int marklow, int markhigh, string gradeName)
        {
            if (Validate())
            {
                return false;
            }

            if (Grades.Count == 0)
            {
                Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            int lasthighest = 0;
            // Accepts a band that ends before the first existing band whose high is at or above
            // its low. With 0-39 and 70-100, adding 40-69 passes 0-39, meets 70-100 and fits since
            // 69 < 70. Adding 30-50 meets 0-39 and fails, since 50 is not below 0.
            foreach (Grade g in Grades)
            {
                lasthighest = g.markHigh;
                if (marklow <= g.markHigh)
                {
                    if (markhigh < g.markLow)
                    {
                        Grades.Add(new Grade(gradeName, marklow, markhigh));
                        return true;
                    }
                    else
                        return false;
                }
            }
            // Otherwise the band must start after the last band's high and below 100.
            if (marklow > lasthighest && marklow < 100)
            {
                Grades.Add(new Grade(gradeName, marklow, markhigh));
                return true;
            }
            return false;
        }

        /// <summary>
        /// Sorts the bands, then requires each low to be exactly one past the previous high,
        /// starting from 0, and the final high to reach at least 100. For 0-39, 40-69, 70-100 the
        /// expected low runs 0, 40, 70 and ends at 101, so it passes. An empty list ends at 0 and
        /// fails.
        /// </summary>
        public bool Validate()
        {
            if (Grades == null)
                return false;

            Grades.Sort();
            int numChecking = 0;
            foreach (Grade g in Grades)
            {
                if (g.markLow == numChecking)
                {
                    numChecking = g.markHigh + 1;
                }
                else
                {
                    return false;
                }
            }
            if (numChecking > 100)
                return true;

            return false;
        }

        #region ITaltetraSerializer Members

        public void XmlSerialize(XmlWriter writer)
        {

            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_NameTag, Name);
            writer.WriteAttributeString("myID", myID.ToString());
            if (Grades != null)
            {
                foreach (Grade g in Grades)
                {
                    g.XmlSerialize(writer);
                }
            }


            writer.WriteEndElement();
        }

        /// <summary>
        /// Appends to the existing Grades and overwrites Name and myID from attributes; a
        /// non-numeric myID makes uint.Parse throw. MoveToElement leaves the attributes so the next
        /// Read continues past the element.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            while (reader.Read())
            {
                switch (reader.Name)
                {
                    case GradingScheme.XML_ClassTag:
                        if (reader.HasAttributes)
                        {
                            while (reader.MoveToNextAttribute())
                            {
                                switch (reader.Name)
                                {
                                    case XML_NameTag:
                                        Name = reader.Value;
                                        break;
                                    case "myID":
                                        myID = uint.Parse(reader.Value);
                                        break;
                                }
                            }
                            reader.MoveToElement();
                        }
                        break;
                    case Grade.XML_ClassTag:
                        Grade g = new Grade();
                        g.PopulateFromXmlSerializer(reader.ReadSubtree());
                        Grades.Add(g);
                        break;
                }
            }
        }

        #endregion
    }
}
