/*
 * Base for answer types built from a list of answer items, where the correct answers and the
 * user's picks are both stored as integer positions into that list. Because those positions point
 * into answers, swapAnswers rewrites the correct positions when items move. removeAnswer rewrites
 * both the correct positions and the user's picks when an item is deleted. Marking compares the
 * picks with the correct positions through AnswerUtils, unless the question is left for manual
 * marking.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using stores;

namespace examdata.client.examProperties.answers
{
    /// <summary> Conatains some basics that any Question answer will need</summary>
    [Serializable]
    public abstract class GeneralAnswer : AnswerDetail
    {
        /// <summary>
        /// Answer items in display order; their positions are the values that correctAnswers and
        /// userSelected hold.
        /// </summary>
        protected List<Item> answers = new List<Item>();
        /// <summary>
        /// Positions in answers that count as correct.
        /// </summary>
        protected List<int> correctAnswers = new List<int>();
        /// <summary>
        /// Positions in answers that the user picked.
        /// </summary>
        protected List<int> userSelected = new List<int>();

        public GeneralAnswer(IExamMassStore p_massStore) : base(p_massStore) { }

        /// <summary>
        /// Swaps two items and moves their correct flags with them. If only idx1 was correct, its
        /// entry becomes idx2 in the same slot, e.g. swapping 0 and 2 with correct {0} gives {2}.
        /// If both were correct, the entries trade places and the set is unchanged. Indices out of
        /// range throw IndexOutOfRangeException.
        /// </summary>
        public void swapAnswers(int idx1, int idx2)
        {
            if (idx1 >= 0 && idx2 >= 0 && idx1 < this.answers.Count && idx2 < this.answers.Count)
            {
                swap(this.answers, idx1, idx2);

                int idx1IsCorrect = this.correctAnswers.IndexOf(idx1);
                int idx2IsCorrect = this.correctAnswers.IndexOf(idx2);

                if (idx1IsCorrect != -1 && idx2IsCorrect != -1)
                {
                    swap(this.correctAnswers, idx1IsCorrect, idx2IsCorrect);
                }
                else if (idx1IsCorrect != -1)
                {
                    this.correctAnswers.RemoveAt(idx1IsCorrect);
                    this.correctAnswers.Insert(idx1IsCorrect, idx2);
                }
                else if(idx2IsCorrect != -1)
                {
                    this.correctAnswers.RemoveAt(idx2IsCorrect);
                    this.correctAnswers.Insert(idx2IsCorrect, idx1);
                }
            }
            else
            {
                throw new System.IndexOutOfRangeException(System.String.Format("Index's must be within range 0 to {0}",(AnswerCount - 1)));
            }
        }

        /// <summary>
        /// Swaps two list positions in place; throws IndexOutOfRangeException if either is outside
        /// 0 to Count-1.
        /// </summary>
        public static void swap<T>(List<T> list, int indexFrom, int indexTo)
        {
            if (indexFrom >= 0 && indexTo >= 0 && indexFrom < list.Count && indexTo < list.Count)
            {
                T temp = list[indexFrom];
                list[indexFrom] = list[indexTo];
                list[indexTo] = temp;
            }
            else
            {
                throw new System.IndexOutOfRangeException(System.String.Format("Index's must be within range 0 to {0}", (list.Count - 1)));
            }
        }

        public virtual bool isCorrect(int p)
        {
            return this.correctAnswers.Contains(p);
        }

        /// <summary>
        /// Uses Item.Equals, so a different object with the same text and image ID counts as
        /// present.
        /// </summary>
        public virtual bool hasAnswer(Item answer)
        {
            foreach (Item a in this.answers)
            {
                if (a.Equals(answer))
                {
                    return true;
                }
            }

            return false;
        }

        public int correctCount
        {
            get { return this.correctAnswers.Count; }
        }

        public int AnswerCount
        {
            get { return this.answers.Count; }
        }

        public int UserCount
        {
            get { return this.userSelected.Count; }
        }

        public virtual Item getAnswer(int pos)
        {
            return this.answers[pos];
        }

        public int getCorrectAnswer(int pos)
        {
            return this.correctAnswers[pos];
        }

        public int getUserAns(int pos)
        {
            return this.userSelected[pos];
        }

        /// <summary>
        /// Appends at the end by passing the current count as the position.
        /// </summary>
        public virtual void addAnswer(Item answer)
        {
            this.addAnswer(answer, this.answers.Count);
        }

        public virtual void addAnswer(Item answer, int position)
        {
            AnswerUtils.addAnswerToList(this.answers, answer, position);
        }

        /// <summary>
        /// Takes an answer position, not a slot in the correct list, and removes the first matching
        /// entry if there is one.
        /// </summary>
        public void removeCorrectAnswer(int idx)
        {
            this.correctAnswers.Remove(idx);
        }

        public void removeUserAnswer(int answer)
        {
            this.userSelected.Remove(answer);
        }

        /// <summary> Get a Comma Delimited string representation of the correct answer Array</summary>
        /// <returns></returns>
        internal string getCorrArray()
        {
            // e.g. correct positions 0 and 3 give "0,3"; an empty list gives an empty string.
            StringBuilder correctStr = new StringBuilder();
            foreach (int correctIdx in this.correctAnswers)
            {
                if (correctStr.Length > 0)
                    correctStr.Append(",");
                correctStr.Append(correctIdx);
            }
            return correctStr.ToString();
        }

        /// <summary>
        /// removed the answer
        /// </summary>
        /// <param name="ansInd"></param>
        public virtual void removeAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd >= this.answers.Count)
            {
                throw new System.IndexOutOfRangeException(System.String.Format("answer Index must be within range 0 to {0}", (this.answers.Count - 1)));
            }
            
            #region Readjust the correct answers
            // Positions are readjusted before the item is removed, because the loop below runs up
            // to AnswerCount, which must still include the removed item to reach the last
            // position. Example: five answers with correct {1,3}; removing 2 turns 3 into 2,
            // giving {1,2}.
            if (this.correctAnswers.Contains(ansInd))   // Remove index if it was in correct list
                this.correctAnswers.Remove(ansInd);

            // Any answers > ansInd needs to be reduced by one
            for (int idx = ansInd + 1; idx < this.AnswerCount; ++idx)
            {
                int correctIdx = this.correctAnswers.IndexOf(idx);
                if (correctIdx != -1)
                    this.correctAnswers[correctIdx] = idx - 1;
            }
            #endregion


            #region Readjust the User Selectec
            // User picks get the same treatment, but by scanning the whole list, e.g. picks {4,0}
            // become {3,0} after removing 2.
            if (this.userSelected.Contains(ansInd))   // Remove index if it was in the user's answers already
                this.userSelected.Remove(ansInd);

            // Any user answers > ansInd needs to be reduced by one
            for (int idx = 0; idx < this.userSelected.Count; ++idx)
            {
                if (this.userSelected[idx] > ansInd)
                    this.userSelected[idx] = this.userSelected[idx] - 1;
            }
            #endregion

            this.answers.RemoveAt(ansInd);
        }

        public bool UserAnswersContains(int ans)
        {
            return this.userSelected.Contains(ans);
        }

        public bool CorrectAnswersContains(int ans)
        {
            return this.correctAnswers.Contains(ans);
        }

        public virtual void ClearUserAnswers()
        {
            this.userSelected.Clear();
        }

        public virtual void ClearCorrectAnswers()
        {
            this.correctAnswers.Clear();
        }

        /// <summary>
        /// Returns -2 instead of a score when the question is left for manual marking. Otherwise
        /// AnswerUtils.mark scores userSelected against correctAnswers with MarksPerItem.
        /// </summary>
        protected override int markExam()
        {
            if (this.MarkLater)
                return -2;

            return AnswerUtils.mark(this.userSelected, this.correctAnswers, this.MarksPerItem);
        }

        public override int maxMarks()
        {
            return AnswerUtils.maxMarks(this.correctAnswers.Count, this.MarksPerItem);
        }
    }
}
