/*
 * Static helpers shared by the answer types: millisecond timestamps counted from 1970, string
 * round-trips of an answer's student state and of an attachment's XML, list insertion and lookup,
 * in-place shuffling, and mark calculation. The student XML helpers wrap a string in an XmlWriter
 * or XmlTextReader and hand it to the answer's own GenerateXmlStudent or PopulateFromXmlStudent,
 * so the answer decides which attributes are written and read. mark and maxMarks follow the same
 * rule: MARKSPERITEM_ALLNEEDED means one mark for the whole question, and any other value is
 * multiplied by the number of correct items.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using System.IO;
using stores;
using System.Collections.Generic;
using examdata.client.examProperties.answers;


namespace examdata.client.examProperties.answers
{
    public static class AnswerUtils
    {
        //year,month,day,hour,minute,seconds,milliseconds
        public static readonly DateTime EPOCH = new DateTime(1970, 1, 1, 0, 0, 0, 0);

        public static DateTime ConvertMillisSince1970ToDateTime(UInt64 unixTimeStamp)
        {
            // Adds the count to EPOCH without any time zone conversion, so the result keeps the
            // epoch's unspecified DateTime kind; counts beyond DateTime's range make
            // AddMilliseconds throw.
            return EPOCH.AddMilliseconds(unixTimeStamp);
        }

        public static UInt64 ConvertDatetimeToMillisSince1970(DateTime dt)
        {
            // Subtraction ignores DateTime.Kind, so local and UTC values are treated alike; dates
            // before 1970 clamp to 0, and Convert.ToUInt64 rounds fractional milliseconds to the
            // nearest whole value.
            TimeSpan offset = dt - EPOCH;
            if (offset.TotalMilliseconds < 0)
                return 0;
            return Convert.ToUInt64(offset.TotalMilliseconds);
        }

        /// <summary>
        /// generates the student XML
        /// </summary>
        /// <param name="question"></param>
        /// <returns></returns>
        public static string generateXMLStrForStudent(Question question)
        {
            // Returns null when either the question or its answer detail is missing.
            if (question != null && question.answerDetail != null)
            {
                StringWriter sw = new StringWriter();
                XmlWriter writer = XmlWriter.Create(sw);
                writer.WriteStartElement("Ans");
                // The attributes written by GenerateXmlStudent land on this inner element, giving
                // an Ans element that wraps one element whose name comes from getNameFromAnswer.
                writer.WriteStartElement(examdata.client.examProperties.Question.getNameFromAnswer(question.answerDetail));
                question.answerDetail.GenerateXmlStudent(writer);
                writer.WriteEndElement();
                writer.WriteEndElement();
                // Closing flushes the writer's buffer into sw; reading sw before this point could
                // miss output.
                writer.Close();
                return sw.ToString();
            }
            return null;
        }

        /// <summary>
        /// populates the question with an XML string
        /// </summary>
        /// <param name="stuXML"></param>
        /// <param name="tmpQuest"></param>
        /// <returns></returns>
        public static void populateFromStudentXML(string stuXML, Question tmpQuest)
        {
            if (stuXML != null && tmpQuest != null && tmpQuest.answerDetail != null)
            {
                StringReader sr = new StringReader(stuXML);
                XmlTextReader reader = new XmlTextReader(sr);
                // The reader starts before the first node and PopulateFromXmlStudent walks every
                // node itself, so the wrapping Ans element is read past and only an element
                // matching the answer's class tag, such as OrderRank's, supplies values.
                tmpQuest.answerDetail.PopulateFromXmlStudent(reader);
                reader.Close();
                sr.Close();
                reader = null;
            }
        }

        public static string generateSummaryXML(AttachmentItem attach)
        {
            if (attach != null)
            {
                StringWriter sw = new StringWriter();
                XmlWriter writer = XmlWriter.Create(sw);
                attach.GetSummaryXML(writer);
                writer.Close();
                return sw.ToString();
            }
            return null;
        }

        public static AttachmentItem populateAttachmentItemFromSummaryXML(String xml)
        {
            if (xml != null)
            {
                StringReader sr = new StringReader(xml);
                XmlTextReader reader = new XmlTextReader(sr);
                // A new AttachmentItem is filled from the XML, while null input gives null rather
                // than an empty item.
                AttachmentItem attach = new client.examProperties.AttachmentItem();
                attach.PopulateFromXmlSerializer(reader);
                reader.Close();
                sr.Close();
                reader = null;
                return attach;
            }
            return null;
        }

        public static void addAnswerToList<T>(List<T> list, T answer, int position)
        {
            // position may equal Count, which appends; any value outside 0..Count throws before
            // the list is changed.
            if (position < 0 || position > list.Count)
            {
                throw new IndexOutOfRangeException(String.Format("position must be within range 0 to {0}", list.Count - 1));
            }
            list.Insert(position, answer);
        }

        public static int indexOf(List<Item> list, Item answer)
        {
            for (int i = 0; i < list.Count; ++i)
            {
                Item tempAnswer = answer;
                // Matches with Equals against each entry; a null answer never matches, so the
                // result is then -1.
                if (tempAnswer != null && (list[i].Equals(tempAnswer)))
                {
                    return i;
                }
            }
            return -1;
        }

        public static void RandomizeOrder<T>(List<T> randomOrder)
        {
            Random rnd = new Random();
            // Fisher-Yates shuffle: each step swaps slot i with a random j in 0..i. For three
            // items, i=2 picks j from 0-2, then i=1 picks j from 0-1.
            for (int i = randomOrder.Count - 1; i > 0; i--)
            {
                int j = rnd.Next(i + 1);
                if (j != i)
                {
                    T tmp = randomOrder[j];
                    randomOrder[j] = randomOrder[i];
                    randomOrder[i] = tmp;
                }
            }
        }

        /// <summary>
        /// marks exam based on right/wrong, or by an amount per correct answer
        /// </summary>
        /// <returns></returns>
        public static int mark<T>(List<T> userSelected, List<T> correctAnswers, int MarksPerItem)
        {
            //if no answer recorded, dont mark, thus not sucessful
            if (userSelected.Count == 0)
            {
                return StaticValues.MARK_UNANSWERED;
            }
            if (userSelected.Count > correctAnswers.Count) return StaticValues.MARK_NEEDSMARKING; //can't be marked

            // Each pick scores once if it equals any correct answer, whatever its position.
            // Example: correct {A,B}, picks {A,C} give successfulTurns 1, so MarksPerItem 2 gives
            // 2 and ALLNEEDED gives 0.
            int successfulTurns = 0;

            //for each answer set user chose, check if each is correct
            //if correct, increase success

            foreach (T ans in userSelected)
            {
                foreach (T corr in correctAnswers)
                {
                    if (ans.Equals(corr))
                    {
                        ++successfulTurns;
                        break;
                    }
                }
            }

            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED) //use normal mark methodology
            {
                if (successfulTurns == correctAnswers.Count)
                    return 1;
                else
                    return 0;
            }
            else //use mark per item methodology
            {
                return (successfulTurns * (int)MarksPerItem);
            }
        }

        /// <summary>
        /// maximum marks allocated to this question
        /// </summary>
        /// <returns></returns>
        public static int maxMarks(int numOfCorrectAnswers, int MarksPerItem)
        {
            // Example: 3 correct answers at 2 marks each gives 6, while the all-needed scheme caps
            // the question at 1, as mark does.
            if (MarksPerItem == StaticValues.MARKSPERITEM_ALLNEEDED)
                return 1;
            return ((int)numOfCorrectAnswers * (int)MarksPerItem);
        }

        public static int getIndexFromControlbyName(Control ctrl)
        {
            int result = -1;
            // Parses the characters after the first three of the control's name, so "btn12" gives
            // 12; names of three characters or fewer, or with a non-numeric tail, give -1.
            if ((ctrl.Name.Length > 3) && (int.TryParse(ctrl.Name.Substring(3), out result)))
            {
                return result;
            }
            return -1;
        }

    }

}
