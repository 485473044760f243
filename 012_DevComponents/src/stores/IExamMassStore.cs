using System.Collections.Generic;
using System.Linq;
using examdata.client.examProperties;
namespace stores
{
    public abstract class IExamMassStore
    {
        /// <summary>
        /// Element names used in the store's XML form. Changing them would stop existing store
        /// files from matching.
        /// </summary>
        public const string XML_ExamsTag = "ExamsList";
        public const string XML_QuestionsTag = "QuestionList";
        public const string XML_GradesTag = "GradeList";
        public const string XML_IDTag = "ID";
        /// <summary>
        /// Not for client use this gets the filestore object so you might add a file created from a basic config
        /// </summary>
        /// <returns></returns>
        public abstract IFileStore getFileStore();
        /// <summary>
        /// Adds a Grade Scheme to this IExamMassStore
        /// </summary>
        /// <returns></returns>
        public abstract GradingScheme AddGradeScheme();
        /// <summary>
        /// adds a question to this IExamMassStore
        /// </summary>
        /// <returns></returns>
        public abstract Question AddQuestion();
        /// <summary>
        /// adds an exam to this IExamMassStore
        /// </summary>
        /// <returns></returns>
        public abstract ExamDetail AddExam();
        /// <summary>
        /// Returns the question at the given index
        /// </summary>
        /// <param name="index">0 based index</param>
        /// <returns></returns>
        public abstract Question getQuestion(uint index);
        /// <summary>
        /// Returns the Grade Scheme at the given index
        /// </summary>
        /// <param name="index"> 0 based index</param>
        /// <returns></returns>
        public abstract GradingScheme getGradeScheme(uint index);
        /// <summary>
        /// returns the Exam at the given index
        /// </summary>
        /// <param name="index"> 0 based index</param>
        /// <returns></returns>
        public abstract ExamDetail getExam(uint index);
        /// <summary>
        /// returns the items in this IExamMassStore as a list the 
        /// items are in the form of "'ID' Scheme summary"
        /// </summary>
        /// <returns></returns>
        public abstract Dictionary<uint, string> GetGradingSchemeSummaryList();
        /// <summary>
        /// Overwrites the Question at curInd with updateQuestion. 
        /// Used when Question data has been updated if curInd is not
        /// in bounds nothing will be done
        /// </summary>
        /// <param name="curInd">The 0 Based index of the question to update</param>
        /// <param name="updatedQuestion">the updated question data</param>
        public abstract void updateQuestion(uint curInd, Question updatedQuestion);
        /// <summary>
        /// Overwrites the Grade at curInd with updateGrade. 
        /// Used when Grade data has been updated if curInd is not
        /// in bounds nothing will be done
        /// </summary>
        /// <param name="curInd">The 0 Based index of the Grade to update</param>
        /// <param name="updatedGrade">the updated Grade data</param>
        public abstract void updateGrade(uint curInd, GradingScheme updatedGrade);
        /// <summary>
        /// Overwrites the Exam at curInd with updatedExam. 
        /// Used when Exam data has been updated if curInd is not
        /// in bounds nothing will be done
        /// </summary>
        /// <param name="curInd">The 0 Based index of the Exam to update</param>
        /// <param name="updatedExam">the updated Exam data</param>
        public abstract void updateExam(uint curInd, ExamDetail updatedExam);
    }
}
