/*
 * Holds a question's text and an ordered list of file-store ids for its attachments, resolving
 * those ids to attachment items through the mass store on request. The text and the ids are
 * written as attributes of one element, the ids as a single delimited string, and read back the
 * same way. Clone gives a copy with its own id list but the same store.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using utils;
using stores;

namespace examdata.client.examProperties
{
    /// <summary>
    /// A structure for holding the details of a question.
    /// </summary>
    [Serializable]
    public class QuestionDetail : ITaltetraSerializer, ICloneable
    {
        public const string XML_ClassTag = "QuestionDetail";
        public const string XML_TextTag = "Text";
        public const string XML_AttachTag = "Attachments";

        /// <summary>
        /// where we can get all of the information from when we need it.
        /// </summary>
        private IExamMassStore massStore;

        #region fields


        /// <summary>
        /// Position matters, because the index-based methods address attachments by their place in
        /// this list.
        /// </summary>
        private List<uint> attachmentStoreIndexIds = new List<uint>();

        /// <summary>
        /// how to validate this question detail.
        /// </summary>
        /// <returns></returns>
        internal ValidateResult Validate()
        {
            // Null or empty text counts as missing; whitespace-only text passes.
            if (string.IsNullOrEmpty(text))
            {
                return ValidateResult.MissingQuestionText;
            }
            return ValidateResult.Good;
        }

        /// <summary>
        /// the text of the question.
        /// </summary>
        public String text { get; set; }

        /// <summary>
        /// Gets an atachment based on the position in the list of indexes.
        /// </summary>
        /// <param name="index">number in the list indexes.</param>
        /// <returns>an AttachmentItem read from the filestore.</returns>
        public AttachmentItem getAttachment(int index)
        {
            // Each call goes to the file store, and an index outside the list throws
            // ArgumentOutOfRangeException.
            return massStore.getFileStore().getFileByID(attachmentStoreIndexIds[index]);
        }

        public uint getAttachmentID(int AIndex)
        {
            return attachmentStoreIndexIds[AIndex];
        }

        /// <summary>
        /// Fetches every attachment from the store in list order, one lookup per id.
        /// </summary>
        public List<AttachmentItem> getAttachmentlist()
        {
            List<AttachmentItem> attachs = new List<AttachmentItem>();
            for (int i = 0; i < attachmentStoreIndexIds.Count; i++)
            {
                attachs.Add(this.getAttachment(i));
            }
            return attachs;
        }

        /// <summary>
        /// Returns the live list, not a copy, so a caller that changes it changes this question.
        /// </summary>
        public List<uint> getAttachmentIDs()
        {
            return attachmentStoreIndexIds;
        }
        /// <summary>
        /// remove an attachment from this question.
        /// </summary>
        /// <param name="index"></param>
        public void removeAttachment(int index)
        {
            attachmentStoreIndexIds.RemoveAt(index);
        }
        /// <summary>
        /// add an attachments ID to this question.
        /// </summary>
        /// <param name="attachID"></param>
        /// <returns>false if it already exists.</returns>
        public bool addAttachment(uint attachID)
        {
            if (!attachmentStoreIndexIds.Contains(attachID))
            {
                attachmentStoreIndexIds.Add(attachID);
                return true;
            }
            else
                return false;
        }
        /// <summary>
        /// Overwrites the id at a position without the duplicate check that addAttachment makes.
        /// </summary>
        public void setAttachment(int Aid, uint fileIndex)
        {
            attachmentStoreIndexIds[Aid] = fileIndex;
        }
        public int getNumOfAttachments()
        {
            return attachmentStoreIndexIds.Count;
        }
        #endregion
        #region Constructors
        /// <summary>
        /// A non-null list is kept as given, not copied, so the caller and this object share it. A
        /// null list keeps the empty default.
        /// </summary>
        public QuestionDetail(IExamMassStore p_massStore, String text, List<uint> attach)
        {
            massStore = p_massStore;

            this.text = text;
            if (attach != null)
            {
                attachmentStoreIndexIds = attach;
            }
        }

        public QuestionDetail(IExamMassStore p_massStore)
        {
            massStore = p_massStore;

        }
        #endregion

        #region ITaltetraSerializer Members

        public void XmlSerialize(XmlWriter writer)
        {
            writer.WriteStartElement(XML_ClassTag);

            writer.WriteAttributeString(XML_TextTag, text);

            if (attachmentStoreIndexIds != null && attachmentStoreIndexIds.Count > 0)
            {
                writer.WriteAttributeString(XML_AttachTag, SerializeHelper.getDelimitedStringFromuintList(this.attachmentStoreIndexIds));
            }

            writer.WriteEndElement();
        }

        /// <summary>
        /// Looks at the reader's current node before reading on, so it handles both a reader
        /// already on the element and a fresh subtree not yet positioned. Each attribute is logged.
        /// An absent Attachments attribute leaves the current list as it was. MoveToElement takes
        /// the reader off the attributes so Read moves to the next node.
        /// </summary>
        public void PopulateFromXmlSerializer(XmlReader reader)
        {
            do
            {
                if (reader.Name == XML_ClassTag && reader.HasAttributes)
                {
                    while (reader.MoveToNextAttribute())
                    {
                        Log.LogMessage("exam.questdetail", LogLevel.INFO, " {0}={1}", reader.Name, reader.Value);
                        switch (reader.Name)
                        {
                            case XML_TextTag:
                                text = reader.Value;
                                break;
                            case XML_AttachTag:
                                attachmentStoreIndexIds = SerializeHelper.getuintListFromDelimitedString(reader.Value);
                                break;
                        }
                    }
                    reader.MoveToElement();
                }
            } while (reader.Read());
        }

        #endregion

        #region ICloneable Members

        /// <summary>
        /// The id list is copied, so edits to the clone's attachments do not reach this one.
        /// </summary>
        public object Clone()
        {
            return new QuestionDetail(massStore)
            {
                attachmentStoreIndexIds = new List<uint>(this.attachmentStoreIndexIds.ToArray()),
                text = this.text
            };
        }

        #endregion

        internal bool containsAttachmentID(uint idx)
        {
            foreach (UInt32 anID in attachmentStoreIndexIds)
            {
                if (idx == anID)
                    return true;
            }

            return false;
        }

        internal bool hasAttachments()
        {
            if (attachmentStoreIndexIds.Count > 0)
                return true;
            else
                return false;
        }
    }
}
