/*
 * Holds one named band of marks, from a low to a high mark inclusive, and tests whether a mark
 * falls in it. It orders bands for sorting, and writes and reads itself as a single XML element
 * carrying name, high and low attributes. The grading scheme sorts its list through CompareTo and
 * finds a mark's band through IsWithinGrade.
 */
using System;
using System.Xml;
using utils;
using System.Windows.Forms;

namespace examdata.client.examProperties
{
    [Serializable]
    public class Grade : IComparable, ITaltetraSerializer
    {
        public const string XML_ClassTag = "Grade";
        public const string XML_NameTag = "Name";
        public const string XML_LowTag = "Low";
        public const string XML_HighTag = "High";

        /// <summary>
        /// Both bounds are inclusive. The checking constructor requires markLow &lt;= markHigh,
        /// while the parameterless constructor and the XML reader take the bounds as given.
        /// </summary>
        public int markLow;
        public int markHigh;
        private string gradeName;
        public Grade(string GradeName, int LowMark, int HighMark)
        {
            gradeName = GradeName;
            if (LowMark > HighMark) { throw new Exception("The values passed for this grade don't make sense."); }
            markHigh = HighMark;
            markLow = LowMark;
        }

        public Grade()
        {
        }

        /// <summary>
        /// Inclusive at both ends: a band of 40 to 69 accepts 40 and 69 but not 70.
        /// </summary>
        public bool IsWithinGrade(int mark)
        {
            if (mark >= markLow && mark <= markHigh)
                return true;
            else
                return false;
        }

        public string GradeName
        {
            get
            {
                return gradeName;
            }

            set
            {
                gradeName = value;
            }
        }

        #region IComparable Members

        /// <summary>
        /// Equal bounds give 0. A band wholly below this one (its high under this low) gives 1, and
        /// every other case gives -1. For this = 40-69 and obj = 0-39 the result is 1, and the
        /// reverse call gives -1. A null or non-Grade argument throws InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            Grade g = obj as Grade;

            if (g != null)
            {
                if (g.markLow == this.markLow && g.markHigh == this.markHigh)
                    return 0;
                else if (g.markHigh < this.markLow)
                    return 1;
                else
                    return -1;
            }
            else
            {
                throw new InvalidCastException("obj is not of type Grade");
            }
        }
        #endregion

        #region ITaltetraSerializer Members

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);
            writer.WriteAttributeString(XML_NameTag, gradeName);
            writer.WriteAttributeString(XML_HighTag, this.markHigh.ToString());
            writer.WriteAttributeString(XML_LowTag, this.markLow.ToString());

            writer.WriteEndElement();
        }

        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            // Reads forward through the whole reader, so it expects a subtree holding one Grade
            // element. Each Grade-named node with attributes overwrites the fields, and a
            // non-numeric High or Low makes Convert.ToInt32 throw.
            while (reader.Read())
            {
                if (reader.Name == Grade.XML_ClassTag)
                {
                    if (reader.HasAttributes)
                    {
                        while (reader.MoveToNextAttribute())
                        {
                            switch (reader.Name)
                            {
                                case XML_NameTag:
                                    gradeName = reader.Value;
                                    break;
                                case XML_HighTag:
                                    markHigh = Convert.ToInt32(reader.Value);
                                    break;
                                case XML_LowTag:
                                    markLow = Convert.ToInt32(reader.Value);
                                    break;
                            }
                        }

                    }
                }
            }
        }
        #endregion
    }
}
