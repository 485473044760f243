using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using ClientExam;
using DevComponents.DotNetBar.Controls;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls.DropDownUI;
using serverstores;
using Xunit;

namespace ExamStart.Tests
{
    /// <summary>The question editor, run from the program's start as the teacher uses it.</summary>
    public abstract class EditorTest : ProgramTest
    {
        protected EditorTest(bool standAlone = false) : base(standAlone) { }

        protected static readonly string[] Types = { "MultiChoice", "DragDrop", "DropDown", "Essay", "HotSpot", "Match", "OrderRank", "ColourPic", "Attach" };

        protected ListView Questions { get { return Gui.Find<ListView>(Wizard, "lvQuestions"); } }

        /// <summary>The exam list's Deployable column for the exam, or null while it is not listed.</summary>
        protected string Deployable(string exam)
        {
            return Gui.Find<ListView>(Wizard, "lvExams")?.Items.Cast<ListViewItem>().FirstOrDefault(i => i.Text == exam)?.SubItems[2].Text;
        }

        protected static ExamDetail StoredExam(string name)
        {
            return ServerExamMassStore.getServerExamMassStore().GetExamList().FirstOrDefault(x => x.Name == name);
        }

        protected static Question StoredQuestion(string text)
        {
            ServerExamMassStore s = ServerExamMassStore.getServerExamMassStore();
            return Enumerable.Range(0, 100).Select(id => s.getQuestion((uint)id)).FirstOrDefault(q => q != null && q.questionDetail.text == text);
        }

        /// <summary>Edit exams (unless the exam list shows) → Add Exam → title → Save; the exam is left chosen.</summary>
        protected void NewExam(string name)
        {
            if (Gui.Get(() => Gui.Find<ListView>(Wizard, "lvExams") == null))
                Gui.Click(Wizard, "btnEditExam");
            Gui.Click(Wizard, "btnNewExam");
            Gui.Until(() => Gui.Find<TextBox>(Wizard, "tbExamTitle") != null, "the exam properties");
            Gui.Do(() => Gui.Find<TextBox>(Wizard, "tbExamTitle").Text = name);
            Gui.Click(Wizard, "btnFinish");
            ChooseExam(name);
        }

        protected void ChooseExam(string name)
        {
            ListViewItem item = null;
            Gui.Until(() => (item = Gui.Find<ListView>(Wizard, "lvExams")?.Items.Cast<ListViewItem>().FirstOrDefault(i => i.Text == name)) != null, "exam " + name);
            Gui.Do(() => item.Selected = true);
        }

        /// <summary>Add Question → the type's button → the editor, the question's text typed in.</summary>
        protected QuestionEditWizard AddQuestion(string type, string text)
        {
            Gui.Click(Wizard, "btnAddQuestion");
            Gui.Click(Wizard, "btn" + type);
            TextBoxX box = null;
            Gui.Until(() => (box = Gui.Find<TextBoxX>(Wizard, "txtEditText")) != null, "the question editor");
            Gui.Do(() => box.Text = text);
            return Gui.Get(() => Gui.Find<QuestionEditWizard>(Wizard));
        }

        /// <summary>Next through every answer panel of the question's type.</summary>
        protected void StepThroughPanels(QuestionEditWizard editor)
        {
            while (Gui.Get(() => Gui.Find<Button>(editor, "btnNext").Visible))
                NextPanel(editor);
        }

        /// <summary>Next, and wait for the next answer panel.</summary>
        protected void NextPanel(QuestionEditWizard editor)
        {
            string before = Gui.Get(() => Gui.Find<Control>(editor, "pnlEdit").Controls[0].GetType().Name);
            Gui.MouseUp(editor, "btnNext");
            Gui.Until(() => Gui.Find<Control>(editor, "pnlEdit").Controls.Count == 1 &&
                Gui.Find<Control>(editor, "pnlEdit").Controls[0].GetType().Name != before, "the panel after " + before);
        }

        /// <summary>On a multi-choice question's question panel: Next, then Add Choice for each.</summary>
        protected void AddChoices(QuestionEditWizard editor, params string[] choices)
        {
            Gui.MouseUp(editor, "btnNext");
            for (int i = 0; i < choices.Length; i++)
            {
                Gui.ClickText(editor, "Add Choice");
                Gui.Until(() => Gui.All(Gui.Find<Control>(editor, "pnlEdit")).OfType<TextBox>().Count() == i + 1, "choice " + i);
                Gui.Do(() => Gui.All(Gui.Find<Control>(editor, "pnlEdit")).OfType<TextBox>().Last().Text = choices[i]);
            }
        }

        /// <summary>Preview: the question as the student sees it, its choices to tick; Close.</summary>
        protected void Preview(QuestionEditWizard editor, string text, params string[] choices)
        {
            Gui.MouseUp(editor, "btnPreview");
            Form preview = Gui.Dialog("Preview");
            Assert.IsType<QuestionPreviewAndMark>(preview);
            Gui.Until(() => Gui.Find<Control>(preview, "QuestionTextLabel")?.Text == text, "the previewed question");
            Assert.Equal(choices.OrderBy(t => t), Gui.Get(() => Gui.All(preview).OfType<CheckBox>().Select(c => c.Text).OrderBy(t => t).ToArray()));
            Gui.Click(preview, "btnAccept");
            Gui.Until(() => !preview.Visible, "the preview closed");
        }

        /// <summary>Save; a question that does not validate asks whether to leave anyway: Yes.</summary>
        protected void Save(QuestionEditWizard editor)
        {
            Gui.MouseUp(editor, "btnSaveAndExit");
            Gui.Until(() => editor.IsDisposed || Application.OpenForms.Cast<Form>().Any(f => f.Text == "Question is Not Deployable"), "the save");
            if (!Gui.Get(() => editor.IsDisposed))
                Gui.Answer("Question is Not Deployable", "Yes");
            Gui.Until(() => Questions != null && Questions.Visible, "the question list");
        }
    }

    public class QuestionTests : EditorTest
    {
        /// <summary>
        /// A question of every type is added with the question wizard, each answer panel
        /// shown, and saved; the server's store holds them and a restart lists them. A drop-down
        /// question defined as the teacher does (a word of its text double-clicked into a drop-down)
        /// makes its exam deployable: the exam list says so at once, as after the restart.
        /// </summary>
        [Fact]
        public void EveryTypeIsAddedSavedOnTheServerAndListedAfterARestart()
        {
            NewExam("Drop down");
            QuestionEditWizard dropDown = AddQuestion("DropDown", "Fill the gap");
            NextPanel(dropDown);
            TextBoxX text = null;
            Gui.Until(() => (text = Gui.All(dropDown).OfType<EditDropDownCtrl>().SelectMany(Gui.All).OfType<TextBoxX>().FirstOrDefault()) != null, "the drop-down's text box");
            Gui.Do(() =>
            {
                text.Text = "The sky is blue today";
                text.Select(11, 4);
                Gui.Raise(text, "OnMouseDoubleClick", new MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0));
            });
            Save(dropDown);
            Gui.Until(() => StoredExam("Drop down").validate() == ValidateResult.OK, "the server's exam deployable");
            Gui.Until(() => Deployable("Drop down") == "Yes", "the exam listed as deployable");

            NewExam("All types");
            foreach (string type in Types)
            {
                QuestionEditWizard editor = AddQuestion(type, "Q " + type);
                if (type == "DragDrop")
                    // Three answers, then three fixed items, lie in two rows: no text box lies under another control.
                    foreach (string add in new[] { "Add Answer Option", "Add Fixed Item" })
                    {
                        while (!Gui.Get(() => Gui.All(editor).OfType<Button>().Any(b => b.Visible && b.Text == add)))
                            NextPanel(editor);
                        string[] names = Enumerable.Range(0, 3).SelectMany(i => new[] { "btnImage" + i, "txt" + i, "rem" + i }).ToArray();
                        Control[] rows = null;
                        for (int i = 0; i < 3; i++)
                            Gui.ClickText(editor, add);
                        Gui.Until(() => (rows = Gui.All(editor).Where(c => names.Contains(c.Name)).ToArray()).Length == 9, "three rows of " + add);
                        Assert.Empty(Gui.Get(() => rows.OfType<TextBox>().SelectMany(a => rows.Where(b => a != b && a.Bounds.IntersectsWith(b.Bounds)).Select(b => a.Name + " over " + b.Name)).ToArray()));
                        if (add == "Add Answer Option")
                        {
                            // The first option, the correct answer in two places, renamed: both take the new name.
                            DragDrop dd = Gui.Get(() => (DragDrop)Gui.All(editor).OfType<examlib.UserControls.DragDropUI.DragDropControl>().First().QuestionToDisplay.answerDetail);
                            TextBox first = (TextBox)rows.Single(r => r.Name == "txt0");
                            Gui.Do(() =>
                            {
                                foreach (int y in new[] { 100, 150 })
                                    dd.CorrectAnswers.Add(new ItemLocation(dd.massStore, new Point(10, y), examdata.StaticValues.ItemMinSize, first.Text, uint.MaxValue));
                                first.Text = "cat";
                                Gui.Raise(first, "OnLostFocus", System.EventArgs.Empty);
                            });
                            Assert.Equal(new[] { "cat", "cat" }, Gui.Get(() => dd.CorrectAnswers.Select(a => a.Text).ToArray()));
                        }
                    }
                StepThroughPanels(editor);
                Save(editor);
            }
            Gui.Until(() => StoredExam("All types")?.GetNumberOfQuestions() == Types.Length, "every question in the server's exam");
            foreach (string type in Types)
                Gui.Until(() => Question.getNameFromAnswer(StoredQuestion("Q " + type)?.answerDetail) == type, "the stored " + type);

            Stop();
            Start();
            Gui.Click(Wizard, "btnEditExam");
            ChooseExam("All types");
            Gui.Until(() => Questions.Items.Count == Types.Length, "the questions listed after the restart");
            Assert.Equal(Types.Select(t => "Q " + t), Gui.Get(() => Questions.Items.Cast<ListViewItem>().Select(i => i.SubItems[2].Text).ToArray()));
            Assert.Equal("Yes", Gui.Get(() => Deployable("Drop down")));
        }

        /// <summary>
        /// A multi-choice question's answers, correct answer, marks and time; saved without
        /// a correct answer it says so; then it is moved and deleted.
        /// </summary>
        [Fact]
        public void AMultiChoiceQuestionIsEditedValidatedReorderedAndDeleted()
        {
            NewExam("Choices");
            Save(AddQuestion("Essay", "First"));
            QuestionEditWizard editor = AddQuestion("MultiChoice", "Pick one, ask@desk");
            Gui.Do(() => Gui.Find<Button>(editor, "btnTiming").PerformClick());
            AddChoices(editor, "red", "blue");

            // Saved without a correct answer: the check's message; No stays in the editor.
            Gui.MouseUp(editor, "btnSaveAndExit");
            Form box = Gui.Dialog("Question is Not Deployable");
            Assert.Contains("There are no Correct Answers Defined", Gui.Get(() => Gui.Message(box)));
            Gui.Answer("Question is Not Deployable", "No");

            Gui.MouseUp(editor, "btnNext");
            Gui.MouseUp(editor, "btnNext");
            Gui.Until(() => Gui.Find<Control>(editor, "numMarksPerItem") != null, "the correct answers panel");
            Gui.Do(() =>
            {
                CheckBox red = Gui.All(editor).OfType<CheckBox>().First(c => c.Text == "red");
                Gui.Raise(red, "OnClick", System.EventArgs.Empty);
                Gui.Find<CheckBox>(editor, "chkMarkAllNeeded").Checked = false;
                Gui.Find<NumericUpDown>(editor, "numMarksPerItem").Value = 3;
            });
            Save(editor);

            Gui.Until(() => (StoredQuestion("Pick one, ask@desk")?.answerDetail as MultiChoice)?.CorrectAnswersContains(0) == true, "the stored correct answer");
            MultiChoice mc = (MultiChoice)StoredQuestion("Pick one, ask@desk").answerDetail;
            Assert.Equal(new[] { "red", "blue" }, new[] { mc.getAnswer(0).Text, mc.getAnswer(1).Text });
            Assert.Equal(3, mc.MarksPerItem);
            Assert.Equal(90, mc.TimeAllowed);

            // Drag the first question below the last.
            Gui.Do(() =>
            {
                ListView lv = Questions;
                Point end = lv.PointToScreen(new Point(5, lv.ClientSize.Height - 5));
                Gui.Raise(lv, "OnDragDrop", new DragEventArgs(new DataObject(lv.Items[0]), 0, end.X, end.Y, DragDropEffects.Move, DragDropEffects.Move));
            });
            Gui.Until(() => StoredQuestion("Pick one, ask@desk") != null && StoredExam("Choices").GetQuestionByIndexInThisExam(0)?.questionDetail.text == "Pick one, ask@desk", "the new order on the server");

            Gui.Do(() => Questions.Items[1].Selected = true);
            Gui.Click(Wizard, "btnDeleteQuestion");
            Gui.Answer("Delete Question", "Yes");
            Gui.Until(() => StoredQuestion("First") == null && StoredExam("Choices").GetNumberOfQuestions() == 1, "the question gone from the server");
        }
    }
}
