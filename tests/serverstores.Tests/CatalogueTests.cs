using examdata.client.examProperties;
using Xunit;

namespace serverstores.Tests
{
    /// <summary>Exams, questions and grading schemes through ExamCommand.</summary>
    public class CatalogueTests : StoreTest
    {
        [Fact]
        public void ItemsAreAddedUpdatedReadSummarisedAndRemoved()
        {
            Assert.Equal("0", Cmd("AddQuestion"));
            Assert.Equal("1", Cmd("AddQuestion"));
            Assert.Equal("0", Cmd("AddExam"));
            Assert.Equal("0", Cmd("AddGradeScheme"));

            Assert.Null(Cmd("updateQuesion", 0, Xml(MultiChoiceQuestion(0, "Is water wet?"))));
            var grades = new GradingScheme(0, null) { Name = "PassFail" };
            grades.Grades.Add(new Grade("Fail", 0, 49));
            grades.Grades.Add(new Grade("Pass", 50, 100));
            Assert.Null(Cmd("updateGrade", 0, Xml(grades)));
            var exam = new ExamDetail(0, null) { Name = "Science", TeacherUserName = "teacher1", gradingToApplyID = 0 };
            exam.questionsStoreIndexIds.Add(0);
            Assert.Null(Cmd("updateExam", 0, Xml(exam)));
            // An id the store never issued is not taken.
            Cmd("updateQuesion", 7, Xml(MultiChoiceQuestion(7, "Stray")));

            Assert.Contains("Is water wet?", Cmd("GetQuest", 0));
            Assert.Equal("", Cmd("GetQuest", 7));
            Assert.Contains("Science", Cmd("GetExam", 0));
            Assert.Contains("PassFail", Cmd("GetGrade", 0));
            Assert.Equal("0©Science©Deployable©True©teacher1", Decode(Cmd("GetExamSum")));
            Assert.Equal("0©PassFail", Decode(Cmd("GetGradingSummary")));
            string all = Cmd("GetMassStore");
            Assert.Contains("Science", all);
            Assert.Contains("Is water wet?", all);
            Assert.Contains("PassFail", all);

            // Removing the exam removes its questions too.
            Assert.Equal("True", Cmd("RemEx", 0));
            Assert.Equal("", Cmd("GetQuest", 0));
            Assert.Contains("myID=\"1\"", Cmd("GetQuest", 1));
            Assert.Equal("True", Cmd("RemQ", 1));
            Assert.Equal("True", Cmd("RemGr", 0));
            Assert.Equal("False", Cmd("RemGr", "x"));
            Assert.Equal("", Cmd("GetExamSum"));
            Assert.Equal("", Cmd("GetGradingSummary"));
        }
    }
}
