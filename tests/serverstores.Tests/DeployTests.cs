using System;
using System.Collections.Generic;
using System.IO;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using stores;
using utils;
using Xunit;

namespace serverstores.Tests
{
    /// <summary>An exam is deployed as a one-exam store and exam.dat.</summary>
    public class DeployTests : StoreTest
    {
        readonly Peer peer = new Peer();

        /// <summary>Exam 0 of question 0 (multiple choice, attaching file 0); files 0 and 1 stored.</summary>
        void MakeExam()
        {
            Cmd("AddFile", uint.MaxValue, "t1", "127.0.0.1", peer.Serve(Dir + "client", "t1", Png(8, 6)), "pic.png", (int)AttachmentType.IMAGE, "8,6");
            Cmd("AddFile", uint.MaxValue, "t2", "127.0.0.1", peer.Serve(Dir + "client", "t2", new byte[] { 7, 7, 7, 7 }), "a.txt", (int)AttachmentType.FILE, "0,0");
            Cmd("AddQuestion");
            Cmd("AddExam");
            var q = MultiChoiceQuestion(0, "Which colour?");
            q.questionDetail = new QuestionDetail(null, "Which colour?", new List<uint> { 0 });
            Cmd("updateQuesion", 0, Xml(q));
            var exam = new ExamDetail(0, null) { Name = "Colours" };
            exam.questionsStoreIndexIds.Add(0);
            Cmd("updateExam", 0, Xml(exam));
        }

        [Fact]
        public void DeployExamServesTheExamStoreAndExamDatWithEveryAttachment()
        {
            MakeExam();
            string reply = Cmd("DeployExam", 0);
            Assert.StartsWith("SendExam@0@", reply);
            string[] parts = reply.Substring("SendExam@0@".Length).Split('\u0002');
            Assert.Equal(Cmd("GetDeployXML", 0), parts[0]);
            var store = (IExamMassStore)XMLSerialize.StringDeserialize(parts[0], typeof(ServerExamMassStore), false, false);
            Assert.Equal("Which colour?", store.getExam(0).GetQuestionByIndexInThisExam(0).Name);

            // The client pulls exam.dat into its downloads folder, where the file store reads it.
            string downloads = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "TaltetraDownloads");
            bool made = !Directory.Exists(downloads);
            try
            {
                peer.Pull(Shell, parts[1].Split('@')[1], Path.Combine(downloads, "exam.dat"));
                store.getFileStore().PopulateFromBinFile("exam.dat");
            }
            finally
            {
                File.Delete(Path.Combine(downloads, "exam.dat"));
                if (made) Directory.Delete(downloads);
            }
            Assert.Equal(Png(8, 6), store.getFileStore().getFileByID(0).rawFile);
            Assert.Equal("a.txt", store.getFileStore().getFileByID(1).FileName);
            Assert.Equal(new byte[] { 7, 7, 7, 7 }, store.getFileStore().getFileByID(1).rawFile);

            string[] ret = Cmd("ReturnExamFile", 0).Split('\u0002');
            Assert.Equal(parts[0], ret[0]);
            Assert.Equal(new[] { "0", "1" }, Cmd("GetFileKeys").Split(','));
        }

        [Fact]
        public void OnlyUnfinishedEssayAndMultipleChoiceExamsSuitTheIPad()
        {
            MakeExam();
            Assert.Equal("True", Cmd("isExamIPADCompatible", 0));
            Assert.Equal("False", Cmd("isExamIPADCompatible", "x"));
            Cmd("AddQuestion");
            var hot = new Question(1, null) { questionDetail = new QuestionDetail(null, "Click it", null), answerDetail = new HotSpot(null) };
            Cmd("updateQuesion", 1, Xml(hot));
            var exam = new ExamDetail(0, null) { Name = "Colours" };
            exam.questionsStoreIndexIds.AddRange(new uint[] { 0, 1 });
            Cmd("updateExam", 0, Xml(exam));
            Assert.Equal("False", Cmd("isExamIPADCompatible", 0));
        }
    }
}
