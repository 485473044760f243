using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using clientstores;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using Xunit;

namespace ClientExam.Tests
{
    /// <summary>
    /// The rules the client stores rest on: the stand-alone editor's store on disk (the store
    /// XML with FileStore.IFS beside it), and the import of old-format (ExamDll) .exam files.
    /// </summary>
    public class ClientStoresTests
    {
        // RTF holding the text, then a 4x4 PNG picture in hex.
        private static string RtfWithPicture(string text)
        {
            using (Bitmap bmp = new Bitmap(4, 4))
            using (MemoryStream ms = new MemoryStream())
            {
                bmp.Save(ms, ImageFormat.Png);
                return "{\\rtf1\\ansi " + text + "\\par {\\pict\\pngblip\\picw60\\pich60\\picwgoal60\\pichgoal60 \r\n" + BitConverter.ToString(ms.ToArray()).Replace("-", "") + "}}";
            }
        }

        private static string NewTempDir()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ClientExamTests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        [Fact]
        public void StandAloneStore_SavesExamWithAttachment_AndOpensItAgain()
        {
            string dir = NewTempDir();
            string storeFile = Path.Combine(dir, StaticValues.MassStoreFileName);
            string source = Path.Combine(dir, "notes.txt");
            byte[] bytes = Encoding.UTF8.GetBytes("two and two make four");
            File.WriteAllBytes(source, bytes);

            // "New" in the stand-alone editor: an empty store written where the user chose.
            ClientExamMassStore store = ClientExamMassStore.newClientExamMassStore(true);
            store.StorePath = storeFile;
            store.SaveAllResources();

            ExamDetail exam = store.AddExam();
            exam.Name = "Arithmetic";
            Question question = store.AddQuestion();
            AttachmentItem added = store.getFileStore().addFile(AttachmentItem.GetSoloAttachItem(AttachmentType.FILE, source));
            question.questionDetail = new QuestionDetail(store, "What is 2+2?", new List<uint> { added.GetID() });
            MultiChoice choice = new MultiChoice(store);
            choice.addAnswer(new Item(store, "3"), 0, false);
            choice.addAnswer(new Item(store, "4"), 1, true);
            question.answerDetail = choice;
            store.updateQuestion(question.GetID(), question);
            exam.AddQuestion(question, 0);
            store.updateExam(exam.GetID(), exam);

            Assert.True(File.Exists(Path.Combine(dir, StaticValues.FileStoreName + utils.ExamConstVariables.taltetraExamFileStoreExt)));

            // "Open": the store read back from its file, attachments from FileStore.IFS.
            ClientExamMassStore opened = ClientExamMassStore.PopulateFromXMLStr(null, File.ReadAllText(storeFile), true);
            opened.StorePath = storeFile;
            ExamDetail reopened = opened.getExam(Assert.Single(opened.getExamKeys()));
            Assert.Equal("Arithmetic", reopened.Name);
            Question q = reopened.GetQuestionByIndexInThisExam(0);
            Assert.Equal("What is 2+2?", q.questionDetail.text);
            AttachmentItem file = q.questionDetail.getAttachment(0);
            Assert.Equal("notes.txt", file.FileName);
            Assert.Equal(bytes, file.rawFile);
            MultiChoice answers = Assert.IsType<MultiChoice>(q.answerDetail);
            Assert.Equal("4", answers.getAnswer(1).Text);
            Assert.True(answers.CorrectAnswersContains(1));
            Assert.False(answers.CorrectAnswersContains(0));
        }

        [Fact]
        public void OldFormatExamFile_ConvertsToNewModel_WithItsRtfPictureRipped()
        {
            // An old .exam file as ExamDll wrote it: a written answer whose question is RTF with a
            // picture, and a choose-one question.
            string rtf = RtfWithPicture("What is 2+2?");

            ExamDll.Exam old = new ExamDll.Exam();
            old.ExamDuration = 45;
            ExamDll.Question written = new ExamDll.Question(rtf, 1);
            written.QuestionType = ExamDll.EQuestionType.TYPE_WRITTEN;
            written.PossibleAnswers.Add('A', new ExamDll.Answer { TheAnswer = "four", IsCorrect = true });
            ExamDll.Question pick = new ExamDll.Question("Pick the even number", 2);
            pick.QuestionType = ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_1;
            pick.PossibleAnswers.Add('A', new ExamDll.Answer { TheAnswer = "3" });
            pick.PossibleAnswers.Add('B', new ExamDll.Answer { TheAnswer = "4", IsCorrect = true });
            old.AddQuestion(written);
            old.AddQuestion(pick);
            string file = old.GetSerialized();
            Assert.Contains("TYPE_WRITTEN", file);

            ClientExamMassStore store = ClientExamMassStore.ConvertOldExamFormatToNew(file, "arithmetic.exam");

            ExamDetail exam = store.getExam(Assert.Single(store.getExamKeys()));
            Assert.Equal(45 * 60, exam.TimeAllowed);
            Assert.Equal(2, exam.GetNumberOfQuestions());

            Question essayQ = exam.GetQuestionByIndexInThisExam(0);
            Assert.Contains("What is 2+2?", essayQ.questionDetail.text);
            Assert.DoesNotContain("\\rtf", essayQ.questionDetail.text);
            Essay essay = Assert.IsType<Essay>(essayQ.answerDetail);
            Assert.Equal(new[] { "four" }, essay.CorrectAnswers);
            AttachmentItem picture = essayQ.questionDetail.getAttachment(0);
            Assert.Equal(AttachmentType.IMAGE, picture.AttachType);
            Assert.NotNull(picture.getImageObject());

            Question choiceQ = exam.GetQuestionByIndexInThisExam(1);
            Assert.Equal("Pick the even number", choiceQ.questionDetail.text);
            MultiChoice choice = Assert.IsType<MultiChoice>(choiceQ.answerDetail);
            Assert.Equal(2, choice.AnswerCount);
            Assert.Equal("4", choice.getAnswer(1).Text);
            Assert.True(choice.CorrectAnswersContains(1));
            Assert.Equal(1, choice.MaxToSelect);
        }

        [Fact]
        public void StandAloneStore_ImportsAnExam()
        {
            ExamDll.Exam old = new ExamDll.Exam();
            ExamDll.Question q = new ExamDll.Question(RtfWithPicture("Name a colour"), 1);
            q.QuestionType = ExamDll.EQuestionType.TYPE_WRITTEN;
            old.AddQuestion(q);
            ClientExamMassStore imported = ClientExamMassStore.ConvertOldExamFormatToNew(old.GetSerialized(), "colours.exam");

            // The stand-alone editor's store has no shell.
            ClientExamMassStore store = ClientExamMassStore.newClientExamMassStore(true);
            store.StorePath = Path.Combine(NewTempDir(), StaticValues.MassStoreFileName);
            store.SaveAllResources();
            store.ImportNewExam(imported.getExam(Assert.Single(imported.getExamKeys())), true);

            ExamDetail exam = store.getExam(Assert.Single(store.getExamKeys()));
            Assert.StartsWith("Name a colour", exam.GetQuestionByIndexInThisExam(0).questionDetail.text);
        }
    }
}
