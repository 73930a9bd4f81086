using System;
using System.Collections.Generic;
using ExamDll;
using Xunit;

namespace Product.Tests.ExamData
{
    public class ExamDllTests
    {
        // q1: a,b correct; q2: a correct, b wrong; q3: a,b,c correct
        static Exam BuildExam(EExamType type)
        {
            var exam = new Exam { ExamType = type, Examinee = "pupil" };
            var q1 = new Question("one", 1);
            q1.PossibleAnswers.Add('a', new Answer("a1", true) { Selected = true });
            q1.PossibleAnswers.Add('b', new Answer("b1", true) { Selected = true });
            var q2 = new Question("two", 2);
            q2.PossibleAnswers.Add('a', new Answer("a2", true) { Selected = true });
            q2.PossibleAnswers.Add('b', new Answer("b2", false) { Selected = true });
            var q3 = new Question("three", 3);
            q3.PossibleAnswers.Add('a', new Answer("a3", true) { Selected = true });
            q3.PossibleAnswers.Add('b', new Answer("b3", true));
            q3.PossibleAnswers.Add('c', new Answer("c3", true));
            exam.AddQuestion(q1);
            exam.AddQuestion(q2);
            exam.AddQuestion(q3);
            return exam;
        }

        [Fact]
        public void Navigation_MovesThroughQuestionsAndReportsThePastEnd()
        {
            var errors = new List<Exception>();
            var exam = BuildExam(EExamType.EXAMTYPE_PERQUESTION);
            exam.SetExceptionHandlerDelegate(errors.Add);
            try
            {
                Assert.Equal("one", exam.GetFirstQuestion().TheQuestion);
                Assert.True(exam.FirstQuestion);
                Assert.Equal("two", exam.GetNextQuestion(false).TheQuestion);
                Assert.True(exam.LastQuestion);
                Assert.Equal("three", exam.GetNextQuestion(false).TheQuestion);
                Assert.True(exam.FinishedQuestions);
                Assert.Equal("two", exam.GetPrevQuestion(false).TheQuestion);
                Assert.Equal("one", exam.GetNextQuestion(true).TheQuestion);
                Assert.Equal("three", exam.GetLastQuestion().TheQuestion);
                Assert.Empty(errors);
                Assert.Null(exam.GetNextQuestion(false));
                Assert.Single(errors);
            }
            finally
            {
                exam.SetExceptionHandlerDelegate(null);
            }
        }

        [Fact]
        public void Mark_PerQuestionAndPerMark()
        {
            var perQuestion = BuildExam(EExamType.EXAMTYPE_PERQUESTION);
            Assert.Equal(100f / 3, perQuestion.Mark(), 3);
            Assert.Equal(1, perQuestion.NumQuestionsCorrect);
            Assert.Equal(3, perQuestion.NumAvailableMarks);

            var perMark = BuildExam(EExamType.EXAMTYPE_PERMARK);
            perMark.Questions[1].Pass = true; // a passed question adds no marks
            Assert.Equal(3f / 6 * 100, perMark.Mark(), 3);
            Assert.Equal(3, perMark.NumQuestionsCorrect);
            Assert.Equal(1, perMark.NumQuestionsPassed);
            Assert.Equal(7, perMark.NumAvailableMarks);
        }

        [Fact]
        public void GetSerialized_LoadSerialize_RoundTrip()
        {
            var exam = BuildExam(EExamType.EXAMTYPE_PERMARK);
            exam.ExamDuration = 45;
            exam.Mark();
            exam.GetFirstQuestion();

            var loaded = new Exam();
            loaded.LoadSerialize(exam.GetSerialized());
            Assert.Equal("pupil", loaded.Examinee);
            Assert.Equal(EExamType.EXAMTYPE_PERMARK, loaded.ExamType);
            Assert.Equal(45, loaded.ExamDuration);
            Assert.Equal(4, loaded.NumQuestionsCorrect);
            Assert.Equal(0, loaded.CurrentQuestionArrayNumber);
            Assert.Equal(3, loaded.NumQuestions);
            Assert.Equal("b2", loaded.Questions[1].PossibleAnswers['b'].TheAnswer);
            Assert.False(loaded.Questions[1].PossibleAnswers['b'].IsCorrect);
            Assert.True(loaded.Questions[2].PossibleAnswers['a'].Selected);
            Assert.Equal(1, loaded.Questions[2].Mark());

            Assert.DoesNotContain("three", exam.GetSerializedIgnoreQuestion());
        }
    }
}
