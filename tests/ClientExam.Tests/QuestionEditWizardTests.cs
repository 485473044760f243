using System;
using System.IO;
using clientstores;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using Xunit;

namespace ClientExam.Tests
{
    public class QuestionEditWizardTests
    {
        [Fact]
        public void Next_BeforeTheQuestionHasLoaded_DoesNothing()
        {
            ClientExamMassStore store = ClientExamMassStore.newClientExamMassStore(true);
            store.StorePath = Path.Combine(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ClientExamTests-" + Guid.NewGuid().ToString("N"))).FullName, StaticValues.MassStoreFileName);
            store.SaveAllResources();
            ExamDetail exam = store.AddExam();
            Question question = store.AddQuestion();
            MultiChoice choice = new MultiChoice(store);
            choice.addAnswer(new Item(store, "3"), 0, false);
            choice.addAnswer(new Item(store, "4"), 1, true);
            question.answerDetail = choice;
            exam.AddQuestion(question, 0);
            // The loaded question is shown through this thread's message loop, which has not run.
            using (QuestionEditWizard wizard = new QuestionEditWizard(exam, 0, new DevComponents.DotNetBar.LabelX()))
            {
                wizard.setStage(0);
            }
        }
    }
}
