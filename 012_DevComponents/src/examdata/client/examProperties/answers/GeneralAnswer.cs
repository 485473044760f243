/*
 * Keeps an ordered list of answer options and two integer lists of positions into it: one for the
 * options marked correct and one for the user's picks. Swapping and removing options update both
 * position lists, so each stored position still names the same option afterwards. Scoring and
 * maximum marks come from these two lists and MarksPerItem through AnswerUtils.
 */
using examdata.client.utils;
using System;
using System.Collections.Generic;
using System.Text;

namespace examdata.client.examProperties.answers
{
    [Serializable]
    public abstract class GeneralAnswer : AnswerDetail 
    {
        /// <summary>
        /// The order of this list defines the integer positions that correctAnswers and
        /// userSelected hold.
        /// </summary>
        protected List<Item> answers = new List<Item>();
        /// <summary>
        /// Holds positions into answers, not Item objects, so reordering or removing answers must
        /// renumber it.
        /// </summary>
        protected List<int> correctAnswers = new List<int>();
        /// <summary>
        /// Holds positions into answers, like correctAnswers; swapAnswers and removeAnswer renumber
        /// it in the same way.
        /// </summary>
        protected List<int> userSelected = new List<int>();
        public GeneralAnswer(stores.IExamMassStore p_massStore)
            : base(p_massStore)
        {
        }
        /// <summary>
        /// Example: correctAnswers [1] and userSelected [3,0]; swapAnswers(1,3) leaves
        /// correctAnswers [3] through the single-match branch and userSelected [1,0]. Indices out
        /// of range throw before any list changes.
        /// </summary>
        public void swapAnswers(int idx1 , int idx2)
        {
            if(idx1 >= 0 && idx2 >=0 && idx1 < answers.Count && idx2 < answers.Count)
                swap<Item>(answers, idx1, idx2);
            else
                throw new IndexOutOfRangeException(string.Format("Index's must be within range 0 to {0}", answers.Count - 1));
            // Swaps only the answers list first, then fixes correctAnswers and userSelected so the
            // same options stay marked correct and selected.
            int ind1 = correctAnswers.IndexOf(idx1);
            int ind2 = correctAnswers.IndexOf(idx2);
            if(ind1 != -1 && ind2 != -1)
                swap<int>(correctAnswers, ind1, ind2);
            else if (ind1 != -1) {
                correctAnswers.RemoveAt(ind1);
                correctAnswers.Insert(ind1 , idx2);
	        }else if (ind2 != -1) {
                correctAnswers.RemoveAt(ind2);
                correctAnswers.Insert(ind2 , idx1);
            }
            for (int i = 0; i < userSelected.Count; i++)
                userSelected[i] = userSelected[i] == idx1 ? idx2 : userSelected[i] == idx2 ? idx1 : userSelected[i];
        }
        /// <summary>
        /// Throws IndexOutOfRangeException if either index is outside the list; equal indices leave
        /// the list unchanged.
        /// </summary>
        public static void swap<T>(List<T> list, int indexFrom, int indexTo)
        {
            if (indexFrom >= 0 && indexTo >= 0 && indexFrom < list.Count && indexTo < list.Count)
            {
                T item = list[indexFrom];
                list[indexFrom] = list[indexTo];
                list[indexTo] = item;
            }
            else
            {
                throw new IndexOutOfRangeException(string.Format("Index's must be within range 0 to {0}", list.Count - 1));
            }
        }
        public virtual bool isCorrect(int p)
        {
            return this.correctAnswers.Contains(p);
        }
        public virtual bool hasAnswer(Item answer)
        {
            foreach(Item item in answers)
            {
                if(item.Equals(answer))
                    return true;
            }
            return false;
        }
        public int correctCount {
            get { return correctAnswers.Count;} 
        }
        public int AnswerCount
        {
            get { return answers.Count; }
        }
        public int UserCount {
            get{return userSelected.Count;} 
        }
        public virtual Item getAnswer(int pos)
        {
            return answers[pos];
        }
        /// <summary>
        /// pos is a slot in correctAnswers, and the value returned is a position in answers.
        /// </summary>
        public int getCorrectAnswer(int pos)
        {
            return correctAnswers[pos];
        }
        public int getUserAns(int pos)
        {
            return userSelected[pos];
        }
        /// <summary>
        /// Passing the current count as the position appends the answer at the end.
        /// </summary>
        public virtual void addAnswer(Item answer)
        {
            addAnswer(answer, answers.Count);
        }
        public virtual void addAnswer(Item answer, int position)
        {
          AnswerUtils.addAnswerToList<Item>(answers , answer, position);
        }
        /// <summary>
        /// Removes by value, so idx is an answer position and not a slot as getCorrectAnswer takes;
        /// only the first equal entry goes.
        /// </summary>
        public void removeCorrectAnswer(int idx)
        {
            correctAnswers.Remove(idx);
        }
        public void removeUserAnswer(int answer)
        {
            userSelected.Remove(answer);
        }
        /// <summary>
        /// Example: correctAnswers [0,2] gives "0,2"; an empty list gives an empty string.
        /// </summary>
        internal string getCorrArray()
        {
            StringBuilder sb = new StringBuilder();

            foreach(int item in correctAnswers)
            {
                if(sb.Length > 0 )
                    sb.Append(",");
                sb.Append(item);
            }
            return sb.ToString();
        }
        /// <summary>
        /// Example: four answers, correctAnswers [1,3] and userSelected [3]; removeAnswer(1) leaves
        /// correctAnswers [2] and userSelected [2]. The renumbering loop reads AnswerCount before
        /// RemoveAt, so it still reaches the last old position.
        /// </summary>
        public virtual void removeAnswer(int ansInd)
        {
            if (ansInd < 0 || ansInd > answers.Count)
            {
                throw new IndexOutOfRangeException(string.Format("answer Index must be within range 0 to {0}", answers.Count - 1));
            }            
            if (correctAnswers.Contains(ansInd))
            {
                correctAnswers.Remove(ansInd);
            }
            for (int i = ansInd + 1; i < AnswerCount; i++ )
            {
                //see if we have a correct answer with this index
                int index = correctAnswers.IndexOf(i);
                if (index != -1)
                {
                    correctAnswers[index] = i - 1;
                }
            }
            if (userSelected.Contains(ansInd))
            {
                userSelected.Remove(ansInd);
            }
            for (int i = 0; i < userSelected.Count; i++ )
            {
                if (userSelected[i] > ansInd)
                {
                    userSelected[i]--;
                }
            }
             answers.RemoveAt(ansInd);            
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
        /// A mark-later item returns -2 before any scoring happens; otherwise AnswerUtils.mark
        /// compares the picks against the correct positions.
        /// </summary>
        protected override int markExam()
        {
            if (this.MarkLater) return -2;
            return AnswerUtils.mark<int>(this.userSelected, this.correctAnswers, MarksPerItem);
        }
        public override int maxMarks()
        {
            return AnswerUtils.maxMarks(this.correctAnswers.Count , MarksPerItem);
        }
    }
}
