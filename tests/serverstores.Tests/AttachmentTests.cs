using System.Collections.Generic;
using System.IO;
using System.Threading;
using examdata.client.examProperties;
using utils;
using Xunit;

namespace serverstores.Tests
{
    /// <summary>The client's side of a transfer: serves and pulls files the way ClientShell does.</summary>
    public class Peer : ExamData.AbstractShell
    {
        /// <summary>
        /// Waits for the shell's file server to listen: Listen starts it on a thread, and across a
        /// network the reply takes that long to arrive.
        /// </summary>
        public static void WaitListening(ExamData.AbstractShell shell)
        {
            Assert.True(SpinWait.SpinUntil(() => shell.m_FileSvr.Listening, 5000));
        }

        /// <summary>Serves the bytes under the name; returns the port.</summary>
        public string Serve(string dir, string name, byte[] bytes)
        {
            Directory.CreateDirectory(dir);
            File.WriteAllBytes(Path.Combine(dir, name), bytes);
            string port = SendExamDatFile(Path.Combine(dir, name))[1];
            WaitListening(this);
            return port;
        }

        /// <summary>Pulls the file the shell offers on the port over loopback.</summary>
        public byte[] Pull(ExamData.AbstractShell from, string port, string path)
        {
            WaitListening(from);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            FilePull(int.Parse(port), new[] { "127.0.0.1" }, path);
            return File.ReadAllBytes(path);
        }
    }

    /// <summary>Attachments pulled from the client and served back.</summary>
    public class AttachmentTests : StoreTest
    {
        readonly Peer peer = new Peer();

        string AddFile(string cmd, uint id, string tmp, byte[] bytes, string name, AttachmentType type, string size)
        {
            string port = peer.Serve(Dir + "client", tmp, bytes);
            return Cmd(cmd, id, tmp, "127.0.0.1", port, name, (int)type, size);
        }

        /// <summary>The summary XML of the stored files of a type, by id.</summary>
        string Summary(int type)
        {
            return string.Join("|", SerializeHelper.getDCT_uint_string(Cmd("CMD_GetSummaryFilesOfType", type)).Values);
        }

        [Fact]
        public void FilesAreAddedListedServedUpdatedAndRemoved()
        {
            byte[] png = Png(8, 6);
            Assert.Equal("0", AddFile("AddFile", uint.MaxValue, "t1", png, "pic.png", AttachmentType.IMAGE, "8,6"));
            Assert.Equal("1", AddFile("AddFile", uint.MaxValue, "t2", new byte[] { 1, 2, 3, 4, 5 }, "notes.txt", AttachmentType.FILE, "0,0"));
            Assert.Equal("0,1", Cmd("GetFileKeys"));
            Assert.Contains("pic.png", Summary((int)AttachmentType.IMAGE));
            Assert.DoesNotContain("notes.txt", Summary((int)AttachmentType.IMAGE));
            Assert.Contains("notes.txt", Summary((int)AttachmentType.ANY));
            // Thumbnails: the image scaled to 80x60, the file's icon.
            List<System.Drawing.Image> thumbs = SerializeHelper.getImageList(Cmd("GetThmb", "0,1"));
            Assert.Equal(2, thumbs.Count);
            Assert.Equal(80, thumbs[0].Width);

            // GetFile answers "ips^port^item xml" and serves the bytes under the item's temp name.
            string[] share = Cmd("GetFile", 0).Split('^');
            var item = new AttachmentItem();
            SerializeHelper.populateFromXML(share[2], item);
            Assert.Equal("pic.png", item.FileName);
            Assert.Equal(png, peer.Pull(Shell, share[1], Dir + "pulled" + Path.DirectorySeparatorChar + item.TempFileName));

            Assert.Null(AddFile("updateFile", 1, "t3", new byte[] { 9, 9, 9, 9, 9, 9 }, "new.txt", AttachmentType.FILE, "0,0"));
            Assert.Contains("new.txt", Summary((int)AttachmentType.FILE));

            // The store keeps them on disk, one file each, and reads them back.
            Shell.ForceSave();
            Assert.Equal(2, Directory.GetFiles(Dir + "store/FileStore", "*.IFS").Length);
            serverstores.ServerExamMassStore.resetMassStore();
            Assert.Equal("0,1", Cmd("GetFileKeys"));

            Assert.Equal("False", Cmd("ServerContainsFile", 0));
            Cmd("AddQuestion");
            Cmd("AddExam");
            var q = MultiChoiceQuestion(0, "Look at the picture");
            q.questionDetail = new QuestionDetail(null, "Look at the picture", new List<uint> { 0 });
            Cmd("updateQuesion", 0, Xml(q));
            var exam = new ExamDetail(0, null) { Name = "Pictures" };
            exam.questionsStoreIndexIds.Add(0);
            Cmd("updateExam", 0, Xml(exam));
            Assert.Equal("True", Cmd("ServerContainsFile", 0));

            Assert.Equal("True", Cmd("RemoveFile", 1));
            Assert.Equal("0", Cmd("GetFileKeys"));
        }

        [Fact]
        public void ACancelledAddStoresNothing()
        {
            Assert.Null(Cmd("CancelFile"));
            Assert.Equal("-1", AddFile("AddFile", uint.MaxValue, "t1", Png(4, 4), "pic.png", AttachmentType.IMAGE, "4,4"));
            Assert.Equal("", Cmd("GetFileKeys"));
        }
    }
}
