/*
 * The base contract for the store that holds exams, questions and grading schemes, each found by a
 * UInt32 ID, together with a file store for attachments. Implementations add, fetch, update and
 * summarise items. The constants name the XML list elements and the ID attribute.
 */
using System;
using System.Collections.Generic;

using ExamData;
using examdata.client.examProperties;

namespace stores
{
    public abstract class IExamMassStore
    {
        public const string XML_ExamsTag = "ExamsList";
        public const string XML_QuestionsTag = "QuestionList";
        public const string XML_GradesTag = "GradeList";
        public const string XML_IDTag = "ID";
        #region MassStore functions

        /// <summary>
        /// QuestionDetail resolves its attachment IDs through this file store.
        /// </summary>
        public abstract IFileStore getFileStore();

        public abstract GradingScheme AddGradeScheme();

        public abstract Question AddQuestion();

        public abstract ExamDetail AddExam();

        public abstract Question getQuestion(UInt32 index);

        public abstract GradingScheme getGradeScheme(UInt32 index);

        public abstract ExamDetail getExam(UInt32 index);

        // Get a dictionary of GradingScheme ID -> Summaries
        public abstract Dictionary<UInt32, string> GetGradingSchemeSummaryList();

        /// <summary>
        /// curInd is the stored item's ID. updatedQuestion is the new content for that ID.
        /// </summary>
        public abstract void updateQuestion(UInt32 curInd, Question updatedQuestion);

        public abstract void updateGrade(UInt32 curInd, GradingScheme updatedGrade);

        public abstract void updateExam(UInt32 curInd, ExamDetail updatedExam);
 
        #endregion
    }
}
