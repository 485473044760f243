using System.IO;
using System.Linq;
using System.Windows.Forms;
using ClientExam;
using Xunit;

namespace ExamStart.Tests
{
    public class StandAloneTests : EditorTest
    {
        public StandAloneTests() : base(true) { }

        /// <summary>
        /// The stand-alone editor makes an exam store on disk, edits an exam's properties
        /// and a question, previews it, and opens the store again after a restart.
        /// </summary>
        [Fact]
        public void TheEditorKeepsItsExamsInAStoreOnDisk()
        {
            string store = Path.Combine(Dir, "mine.IES");
            Directory.CreateDirectory(Dir);
            Assert.False(Gui.Get(() => Gui.Find<Button>(Wizard, "btnDeployExam").Visible || Gui.Find<Button>(Wizard, "btnShowFeedback").Visible));
            Gui.Click(Wizard, "btnEditExam");
            Gui.Click(Wizard, "btnNew");
            Gui.FileDialog("New", store, "Save");
            Gui.Click(Wizard, "btnNewExam");
            Gui.Until(() => Gui.Find<TextBox>(Wizard, "tbExamTitle") != null, "the exam properties");
            Gui.Do(() =>
            {
                Gui.Find<TextBox>(Wizard, "tbExamTitle").Text = "On disk";
                Gui.Find<CheckBox>(Wizard, "chkAllowedBack").Checked = true;
            });
            Gui.Click(Wizard, "btnFinish");
            ChooseExam("On disk");

            QuestionEditWizard editor = AddQuestion("MultiChoice", "Offline?");
            AddChoices(editor, "yes", "no");
            Preview(editor, "Offline?", "yes", "no");
            Save(editor);
            Gui.Until(() => File.Exists(store) && File.ReadAllText(store).Contains("Offline?"), "the question in the store file");

            Stop();
            Start();
            Gui.Click(Wizard, "btnEditExam");
            Gui.Click(Wizard, "btnOpen");
            Gui.FileDialog("Open", store, "Open");
            ChooseExam("On disk");
            Gui.Until(() => Questions.Items.Count == 1 && Questions.Items[0].SubItems[2].Text == "Offline?", "the question listed from the store file");
        }
    }
}
