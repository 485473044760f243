/*
 * Base class for answers chosen from a list of options: answers holds the options, while
 * correctAnswers and userSelected hold indices into it. swapAnswers and removeAnswer rewrite both
 * index lists so they keep pointing at the same options after reordering or removal. Marking
 * passes the user and correct index lists to AnswerUtils.mark, unless MarkLater is set, in which
 * case it returns needs-marking.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using stores;

namespace examdata.client.examProperties.answers {
    [Serializable]
    public abstract class GeneralAnswer : AnswerDetail {
        protected List<Item> answers = new List<Item>();
        /// <summary>
        /// Positions in answers that count as correct, such as [0, 2].
        /// </summary>
        protected List<int> correctAnswers = new List<int>();
        /// <summary>
        /// Positions in answers that the student picked, stored in the same index space as
        /// correctAnswers.
        /// </summary>
        protected List<int> userSelected = new List<int>();

        public GeneralAnswer(IExamMassStore p_massStore) : base(p_massStore) { }

        /// <summary>
        /// Swapping two answers also remaps the correct indices. If both are correct, their entries
        /// swap. If only one is correct, it is rewritten to point at the other position, so the
        /// correct text stays marked correct. The user's selections follow their options the same way.
        /// </summary>
        public void swapAnswers(int idx1, int idx2) {
            // Example: options [A,B,C] with correct [0]. swapAnswers(0,2) finds field1 = 0 and
            // field2 = -1, so the correct list becomes [2], and C's old slot now holds A.
            if (idx1 >= 0 && idx2 >= 0 && idx1 < answers.Count && idx2 < answers.Count) {
                swap<Item>(answers, idx1, idx2);
                int field1 = correctAnswers.IndexOf(idx1);
                int field2 = correctAnswers.IndexOf(idx2);
                if (field1 != -1 && field2 != -1) {
                    swap<int>(correctAnswers, field1, field2);
                } else {
                    if (field1 != -1) {
                        correctAnswers.RemoveAt(field1);
                        correctAnswers.Insert(field1, idx2);
                    }
                    if (field2 != -1) {
                        correctAnswers.RemoveAt(field2);
                        correctAnswers.Insert(field2, idx1);
                    }
                }
                // A selection of idx1 becomes idx2 and the reverse; all other selections are
                // unchanged.
                for (int i = 0; i < userSelected.Count; i++)
                    userSelected[i] = userSelected[i] == idx1 ? idx2 : userSelected[i] == idx2 ? idx1 : userSelected[i];
            } else {
                throw new IndexOutOfRangeException(string.Format("Index's must be within range 0 to {0}", answers.Count - 1));
            }

        }

        /// <summary>
        /// Swaps two positions in any list and throws when either index is out of range.
        /// </summary>
        public static void swap<T>(List<T> list, int indexFrom, int indexTo) {
            if (indexFrom >= 0 && indexTo >= 0 && indexFrom < list.Count && indexTo < list.Count) {
                T temp = list[indexFrom];
                list[indexFrom] = list[indexTo];
                list[indexTo] = temp;
            } else {
                throw new IndexOutOfRangeException(string.Format("Index's must be within range 0 to {0}", list.Count - 1));
            }
        }

        public virtual bool isCorrect(int p) { return correctAnswers.Contains(p); }
        public virtual bool hasAnswer(Item answer) { foreach (Item item in answers) { if (item.Equals(answer)) return true; } return false; }
        public int correctCount { get { return correctAnswers.Count; } }
        public int AnswerCount { get { return answers.Count; } }
        public int UserCount { get { return userSelected.Count; } }
        public virtual Item getAnswer(int pos) { return answers[pos]; }
        /// <summary>
        /// pos indexes into correctAnswers, not into answers; the value returned is an answer
        /// position.
        /// </summary>
        public int getCorrectAnswer(int pos) { return correctAnswers[pos]; }
        public int getUserAns(int pos) { return userSelected[pos]; }
        public virtual void addAnswer(Item answer) { addAnswer(answer, answers.Count); }
        /// <summary>
        /// The insertion itself is done by AnswerUtils.addAnswerToList. This method does not shift
        /// correctAnswers or userSelected, so indices at or after the insert position keep their
        /// old numbers.
        /// </summary>
        public virtual void addAnswer(Item answer, int position) { AnswerUtils.addAnswerToList<Item>(answers, answer, position); }
        /// <summary>
        /// idx is an answer position to remove from the list, not a position in correctAnswers;
        /// removeUserAnswer works the same way.
        /// </summary>
        public void removeCorrectAnswer(int idx) { correctAnswers.Remove(idx); }
        public void removeUserAnswer(int answer) { userSelected.Remove(answer); }

        /// <summary>
        /// Comma-joins the correct indices, so [0,2] gives "0,2" and an empty list gives "".
        /// </summary>
        internal string getCorrArray() {
            StringBuilder sb = new StringBuilder();
            foreach (int i in correctAnswers) {
                if (sb.Length > 0) { sb.Append(","); }
                sb.Append(i);
            }
            return sb.ToString();
        }

        public virtual void removeAnswer(int ansInd) {
            if (ansInd < 0 || ansInd > answers.Count) throw new IndexOutOfRangeException(string.Format("answer Index must be within range 0 to {0}", answers.Count - 1));
            if (correctAnswers.Contains(ansInd)) { correctAnswers.Remove(ansInd); }
            // Shifts the correct indices above the removed position down by one, checking
            // positions in rising order. Example: correct [1,3], remove 1 gives [3] and then [2].
            for (int ind = ansInd + 1; ind < AnswerCount; ++ind) { int cIndex = correctAnswers.IndexOf(ind); if (cIndex != -1) { correctAnswers[cIndex] = ind - 1; } }
            if (userSelected.Contains(ansInd)) { userSelected.Remove(ansInd); }
            // Selections above the removed position shift down in the same way, so they still
            // point at the same option.
            for (int us = 0; us < userSelected.Count; ++us) { if (userSelected[us] > ansInd) { userSelected[us] = userSelected[us] - 1; } }
            answers.RemoveAt(ansInd);
        }

        public bool UserAnswersContains(int ans) { return userSelected.Contains(ans); }
        public bool CorrectAnswersContains(int ans) { return correctAnswers.Contains(ans); }

        public virtual void ClearUserAnswers() { userSelected.Clear(); }
        public virtual void ClearCorrectAnswers() { correctAnswers.Clear(); }

        /// <summary>
        /// When MarkLater is set, marking returns needs-marking instead of a score.
        /// </summary>
        protected override int markExam() { if (MarkLater) { return StaticValues.MARK_NEEDSMARKING; }
            return AnswerUtils.mark<int>(userSelected, correctAnswers, MarksPerItem);
        }

        /// <summary>
        /// The maximum is based on the number of correct options and MarksPerItem.
        /// </summary>
        public override int maxMarks() { return AnswerUtils.maxMarks(correctAnswers.Count, MarksPerItem); }
    }
}
