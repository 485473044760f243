using System.Linq;
using System.Windows.Forms;
using ClientExam;
using ClientExam.EditorWizard;
using examdata.client.examProperties;
using examlib;
using examlib.UserControls;
using Xunit;

namespace ExamStart.Tests
{
    public class TaskAndExamTests : EditorTest
    {
        /// <summary>The task screen leads to the editor, the deploy screen and the feedback.</summary>
        [Fact]
        public void TheTaskScreenOpensEditDeployAndFeedback()
        {
            Gui.Click(Wizard, "btnEditExam");
            Gui.Until(() => Gui.Find<ExamAndQuestionSelector>(Wizard) != null, "the exam editor with the server's store");
            Gui.Click(Wizard, "btnBACK");
            Gui.Click(Wizard, "btnDeployExam");
            Gui.Until(() => Gui.Find<DeployExamCtrl>(Wizard) != null, "the deploy screen");
            Gui.Click(Wizard, "btnBACK");
            Gui.Click(Wizard, "btnShowFeedback");
            Gui.Until(() => Gui.Find<FeedbackCtrl>(Wizard) != null, "the feedback screen");
            Gui.Click(Wizard, "btnBACK");
            Gui.Until(() => Gui.Find<SelectTaskCtrl>(Wizard) != null, "the task screen again");
        }

        /// <summary>A new exam's properties are saved on the server.</summary>
        [Fact]
        public void ANewExamsPropertiesAreStored()
        {
            Gui.Click(Wizard, "btnEditExam");
            Gui.Click(Wizard, "btnNewExam");
            Gui.Until(() => Gui.Find<ExamEditPanel>(Wizard) != null, "the exam properties");
            Gui.Do(() =>
            {
                Gui.Find<TextBox>(Wizard, "tbExamTitle").Text = "Algebra";
                Gui.Find<CheckBox>(Wizard, "chkAllowedBack").Checked = true;
                Gui.Find<CheckBox>(Wizard, "chkIsMarkLater").Checked = true;
                Gui.Find<CheckBox>(Wizard, "chkRandomOrder").Checked = true;
                Gui.Find<Button>(Wizard, "btnTiming").PerformClick();
                Gui.Find<TimeBox>(Wizard, "numTimeAllowed").Value = 45 * 60;
            });
            Gui.Click(Wizard, "btnFinish");
            Gui.Until(() => StoredExam("Algebra") != null, "the exam on the server");
            ExamDetail stored = StoredExam("Algebra");
            Assert.True(stored.IsAllowedToGoBack && stored.IsMarkLater);
            Assert.Equal(ExamDetail.Order.Random, stored.QuestionOrder);
            Assert.Equal(45 * 60, stored.TimeAllowed);
        }
    }
}
