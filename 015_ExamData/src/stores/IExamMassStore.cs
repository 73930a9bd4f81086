/*
 * Declares, as an abstract class, what a store of exams, questions and grading schemes must
 * provide, with each item addressed by a uint index. It also holds the XML tag names for its lists
 * and IDs. AnswerDetail reaches attachments through getFileStore().
 */
using examdata.client.examProperties;
using System.Collections.Generic;

namespace stores
{
    public abstract class IExamMassStore
    {
        public abstract IFileStore getFileStore();
        public abstract GradingScheme AddGradeScheme();
        public abstract Question AddQuestion();
        public abstract ExamDetail AddExam();
        public abstract Question getQuestion(uint index);
        public abstract GradingScheme getGradeScheme(uint index);
        public abstract ExamDetail getExam(uint index);
        public abstract Dictionary<uint, string> GetGradingSchemeSummaryList();
        /// <summary>
        /// Each update method takes the item's index together with the updated object.
        /// </summary>
        public abstract void updateQuestion(uint curInd, Question updatedQuestion);
        public abstract void updateGrade(uint curInd, GradingScheme updatedGrade);
        public abstract void updateExam(uint curInd, ExamDetail updatedExam);
        public const string XML_ExamsTag = "ExamsList";
        public const string XML_QuestionsTag = "QuestionList";
        public const string XML_GradesTag = "GradeList";
		public const string XML_IDTag = "ID";
    }
}
