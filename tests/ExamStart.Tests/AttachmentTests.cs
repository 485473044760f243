using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using ClientExam;
using examdata.client.examProperties;
using Xunit;

namespace ExamStart.Tests
{
    public class AttachmentTests : EditorTest
    {
        readonly byte[] notes = { 1, 2, 3, 4, 5 };

        string MakeFiles()
        {
            Directory.CreateDirectory(Dir);
            File.WriteAllBytes(Path.Combine(Dir, "notes.txt"), notes);
            using (Bitmap bmp = new Bitmap(8, 6)) bmp.Save(Path.Combine(Dir, "pic.png"), ImageFormat.Png);
            return Dir;
        }

        /// <summary>In the attachment dialog: Import (the file the host's open dialog gives), then Add.</summary>
        void AttachThroughTheDialog(Control from, string button, string file)
        {
            ExamStart.Host.Ask = (command, filter) => command == "User_Open" ? Path.Combine(Dir, file) : null;
            Gui.Click(from.FindForm(), button);
            Form dialog = Gui.Dialog("Add / Import Attachment");
            Gui.Click(dialog, "btnImport");
            Gui.Until(() => Gui.Find<ListView>(dialog, "itemPanel1").Items.Cast<ListViewItem>().Any(i => i.Text.EndsWith(file) && i.Selected), "the uploaded " + file);
            Gui.Click(dialog, "btnAdd");
            Gui.Until(() => !dialog.Visible, "the dialog closed");
        }

        /// <summary>
        /// A file attached to a question and a background image, each uploaded to the
        /// server's file store through the attachment dialog.
        /// </summary>
        [Fact]
        public void AFileAndABackgroundImageAreUploadedToTheServer()
        {
            MakeFiles();
            NewExam("Attachments");
            QuestionEditWizard editor = AddQuestion("MultiChoice", "With a file");
            AttachThroughTheDialog(editor, "btnAttach", "notes.txt");
            StepThroughPanels(editor);
            AttachThroughTheDialog(editor, "btnBackground", "pic.png");
            Save(editor);

            Gui.Until(() => StoredQuestion("With a file")?.answerDetail.getBackgroundImageID() != uint.MaxValue, "the stored question");
            Question q = StoredQuestion("With a file");
            Assert.Equal(1, q.questionDetail.getNumOfAttachments());
            string reply = Host.Server.ExamCommand("CMD_GetSummaryFilesOfType@" + (int)AttachmentType.ANY);
            string files = string.Join("|", utils.SerializeHelper.getDCT_uint_string(reply.Substring(reply.IndexOf('\x01') + 1)).Values);
            Assert.Contains("notes.txt", files);
            Assert.Contains("pic.png", files);
        }

        /// <summary>A .png that is no image: the error is shown and the dialog is ready again.</summary>
        [Fact]
        public void AnUnreadableImageLeavesTheDialogReady()
        {
            File.WriteAllBytes(Path.Combine(MakeFiles(), "bad.png"), notes);
            NewExam("Bad image");
            QuestionEditWizard editor = AddQuestion("MultiChoice", "With a bad image");
            ExamStart.Host.Ask = (command, filter) => command == "User_Open" ? Path.Combine(Dir, "bad.png") : null;
            Gui.Click(editor.FindForm(), "btnAttach");
            Form dialog = Gui.Dialog("Add / Import Attachment");
            Gui.Click(dialog, "btnImport");
            Gui.Answer("Error reading in file", "OK");
            Gui.Until(() => Gui.Find<Button>(dialog, "btnImport").Enabled, "the dialog ready again", 10000);
        }

        /// <summary>An attachment of a question is opened (this machine's opener) or saved.</summary>
        [Fact]
        public void AnAttachmentIsOpenedOrSaved()
        {
            MakeFiles();
            string opened = null;
            ExamStart.Host.Opener = path => opened = path;
            NewExam("Open and save");
            QuestionEditWizard editor = AddQuestion("Essay", "Read the notes");
            AttachThroughTheDialog(editor, "btnAttach", "notes.txt");

            Gui.MouseUp(editor, "btnFile");
            Gui.ClickText(editor, "notes.txt");
            Gui.Answer("Open / Save", "Open");
            Gui.Until(() => opened != null, "the opener called");
            Assert.Equal(notes, File.ReadAllBytes(opened));
            File.Delete(opened);

            string saved = Path.Combine(Dir, "saved.txt");
            Gui.ClickText(editor, "notes.txt");
            Gui.Answer("Open / Save", "Save");
            Gui.FileDialog("Save", saved, "Save");
            Gui.Until(() => File.Exists(saved), "the saved file");
            Assert.Equal(notes, File.ReadAllBytes(saved));
        }
    }
}
