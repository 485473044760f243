using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using examdata;
using examdata.client.examProperties;
using utils;
using Xunit;

namespace ExamStart.Tests
{
    /// <summary>Export an exam to a folder, import an old-format .exam file.</summary>
    public class ExportImportTests : EditorTest
    {
        [Fact]
        public void AnExamIsExportedToTheChosenFolder()
        {
            string target = Path.Combine(Dir, "exports");
            Directory.CreateDirectory(target);
            ExamStart.Host.Ask = (command, text) => command == "User_SelectFolder" ? target : null;
            NewExam("Export me");
            Save(AddQuestion("Essay", "Why?"));
            Gui.Click(Wizard, "btnExport");
            Gui.Answer("Success", "OK");

            string store = Path.Combine(target, "Export me", StaticValues.MassStoreFileName);
            Assert.True(File.Exists(store), store);
            Assert.Contains("Why?", File.ReadAllText(store));
            Assert.True(File.Exists(Path.Combine(target, "Export me", StaticValues.FileStoreName + ExamConstVariables.taltetraExamFileStoreExt)));
            Assert.False(Directory.Exists(StaticValues.StandAloneMassStoreDir), "the export's working folder is removed");
        }

        /// <summary>The conversion itself, its RTF pictures ripped, is ClientExam.Tests'.</summary>
        [Fact]
        public void AnOldFormatExamFileIsImported()
        {
            // Its question holds a picture in RTF.
            string picture;
            using (Bitmap bmp = new Bitmap(4, 4))
            using (MemoryStream ms = new MemoryStream())
            {
                using (Graphics g = Graphics.FromImage(bmp)) g.Clear(Color.Red);
                bmp.Save(ms, ImageFormat.Png);
                picture = BitConverter.ToString(ms.ToArray()).Replace("-", "");
            }
            ExamDll.Exam old = new ExamDll.Exam();
            ExamDll.Question pick = new ExamDll.Question("{\\rtf1\\ansi Which is even?\\par {\\pict\\pngblip\\picw4\\pich4\\picwgoal60\\pichgoal60 \r\n" + picture + "}}", 1);
            pick.QuestionType = ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1;
            pick.PossibleAnswers.Add('A', new ExamDll.Answer { TheAnswer = "3" });
            pick.PossibleAnswers.Add('B', new ExamDll.Answer { TheAnswer = "4", IsCorrect = true });
            old.AddQuestion(pick);
            string file = Path.Combine(Dir, "old" + ExamConstVariables.TaltetraOldExamSaveExt);
            Directory.CreateDirectory(Dir);
            File.WriteAllText(file, old.GetSerialized());
            ExamStart.Host.Ask = (command, filter) => command == "User_Open" && filter.Contains(ExamConstVariables.TaltetraOldExamSaveExt) ? file : null;

            Gui.Click(Wizard, "btnEditExam");
            Gui.Click(Wizard, "btnImport");
            Gui.Until(() => Gui.Find<System.Windows.Forms.ListView>(Wizard, "lvExams").Items.Count == 1, "the imported exam listed");
            Question q = serverstores.ServerExamMassStore.getServerExamMassStore().GetExamList().Single().GetQuestionByIndexInThisExam(0);
            Assert.StartsWith("Which is even?", q.questionDetail.text);
            Assert.Equal("4", ((examdata.client.examProperties.answers.MultiChoice)q.answerDetail).getAnswer(1).Text);

            // The picture is the question's own, in the teacher's store, after a restart too.
            for (int run = 0; run < 2; run++)
            {
                if (run == 1) { Stop(); Start(); }
                AttachmentItem attached = serverstores.ServerExamMassStore.getServerExamMassStore().GetExamList().Single().GetQuestionByIndexInThisExam(0).questionDetail.getAttachment(0);
                Assert.Equal(AttachmentType.IMAGE, attached.AttachType);
                using (Bitmap shown = new Bitmap(attached.getImageObject()))
                    Assert.Equal(Color.Red.ToArgb(), shown.GetPixel(1, 1).ToArgb());
            }
        }
    }
}
