using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using ClientExam;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ServerExam;
using utils;
using Xunit;

namespace ExamStart.Tests
{
    /// <summary>Exams put straight into a server's store, as the editor would have left them.</summary>
    public static class Exams
    {
        static string Xml(ITaltetraSerializer item)
        {
            StringWriter sw = new StringWriter();
            using (XmlTextWriter xw = new XmlTextWriter(sw)) item.XmlSerialize(xw);
            return sw.ToString();
        }

        static uint Add(ServerShell server, string command)
        {
            string reply = server.ExamCommand(command);
            return uint.Parse(reply.Substring(reply.IndexOf('\x01') + 1));
        }

        public static uint Seed(ServerShell server, string name, string owner, int timeAllowed, params Func<uint, Question>[] questions)
        {
            ExamDetail exam = new ExamDetail(Add(server, "AddExam"), null) { Name = name, TeacherUserName = owner, TimeAllowed = timeAllowed, IsAllowedToGoBack = true };
            foreach (Func<uint, Question> make in questions)
            {
                Question q = make(Add(server, "AddQuestion"));
                server.ExamCommand("updateQuesion@" + q.GetID() + "@" + Xml(q));
                exam.questionsStoreIndexIds.Add(q.GetID());
            }
            server.ExamCommand("updateExam@" + exam.GetID() + "@" + Xml(exam));
            return exam.GetID();
        }

        public static Question Choice(uint id)
        {
            MultiChoice mc = new MultiChoice(null);
            mc.addAnswer(new Item(null, "yes"), 0, true);
            mc.addAnswer(new Item(null, "no"), 1, false);
            return new Question(id, null) { questionDetail = new QuestionDetail(null, "Pick", null), answerDetail = mc };
        }

        public static Question Written(uint id)
        {
            return new Question(id, null) { questionDetail = new QuestionDetail(null, "Explain", null), answerDetail = new Essay(null) { MarkLater = true } };
        }

        public static Question FileAnswer(uint id)
        {
            return new Question(id, null) { questionDetail = new QuestionDetail(null, "Send your file", null), answerDetail = new Attachment(null) };
        }
    }

    /// <summary>A student's host as the test plays it: joined on the port, it records what the teacher pushes.</summary>
    public class PlayedStudent
    {
        public readonly Link Link;
        public readonly BlockingCollection<string> Pushed = new BlockingCollection<string>();

        public PlayedStudent(int port, string name)
        {
            Link = new Link(new TcpClient("127.0.0.1", port));
            Link.Send(Link.Hello, name);
            new Thread(() => { char k; string t; while (Link.Read(out k, out t)) if (k == Link.Push) Pushed.Add(t); }) { IsBackground = true }.Start();
        }

        public string Next()
        {
            string t;
            Assert.True(Pushed.TryTake(out t, 30000), "nothing pushed");
            return t;
        }
    }

    /// <summary>The teacher deploys to a joined student, follows and marks them, ends the exam.</summary>
    public class DeployTests : ProgramTest
    {
        [Fact]
        public void AnExamIsDeployedFollowedMarkedAndEnded()
        {
            uint id = Exams.Seed(Host.Server, "Deploy me", Environment.UserName, -1, Exams.Choice, Exams.Written);
            Exams.Seed(Host.Server, "Someone else's", "someone", -1, Exams.Choice);
            PlayedStudent bob = new PlayedStudent(Host.Port, "bob~pc1");
            Gui.Until(() => Host.StudentNames.Contains("bob~pc1"), "bob joined");

            // The deploy screen lists the teacher's own exams, all with "Show All Exams".
            Gui.Click(Wizard, "btnDeployExam");
            DevComponents.AdvTree.AdvTree tree = null;
            Gui.Until(() => (tree = Gui.Find<DevComponents.AdvTree.AdvTree>(Wizard)) != null && tree.Nodes.Count == 1, "the teacher's exam listed");
            Gui.Do(() => Gui.Find<CheckBox>(Wizard, "chkShowAllExam").Checked = true);
            Assert.Equal(2, Gui.Get(() => tree.Nodes.Count));
            Gui.Do(() => tree.SelectedNode = tree.Nodes.Cast<DevComponents.AdvTree.Node>().First(n => n.Text == "Deploy me"));
            Gui.Click(Wizard, "btnExamTaker");

            // The student gets the exam's store and where to pull its files from.
            string[] sendExam = bob.Next().Split('@');
            Assert.Equal("teacher\x01SendExam", sendExam[0]);
            Assert.Equal("" + id, sendExam[1]);
            Assert.Contains("Deploy me", sendExam[2]);
            Assert.EndsWith("\x02" + "127.0.0.1", sendExam[2]);

            // The feedback screen follows the student: on question 2, then finished with an answer.
            FeedbackCtrl feedback = null;
            Gui.Until(() => (feedback = Gui.Find<FeedbackCtrl>(Wizard)) != null && Gui.Find<Control>(Wizard, "lblInformation").Text.EndsWith("Deploy me"), "the feedback screen following the exam");
            ListView students = Gui.Find<ListView>(feedback, "lvStudents");
            Question answered = Exams.Written(1);
            ((Essay)answered.answerDetail).UserText = "because";
            bob.Link.Send(Link.Command, string.Join("@", "SendToStatusClient", "", "bob~pc1", id, 0, 40, false, "", 0, 1, 5, AnswerUtils.generateXMLStrForStudent(Exams.Choice(0)), "", "", ""));
            Gui.Until(() => students.Items.Count == 1 && students.Items[0].SubItems[1].Text == "2 / 2", "bob on question 2");
            // With it bob's machine offers a file answer, which the teacher's machine fetches.
            Directory.CreateDirectory(Path.Combine(Dir, "bob"));
            File.WriteAllBytes(Path.Combine(Dir, "bob", "answer-file"), new byte[] { 4, 2 });
            string[] offer = new Peer().SendExamDatFile(Path.Combine(Dir, "bob", "answer-file"));
            bob.Link.Send(Link.Command, string.Join("@", "SendToStatusClient", "", "bob~pc1", id, 0, 70, true, "", 1, -1, 9, AnswerUtils.generateXMLStrForStudent(answered), "answer-file", offer[0], offer[1]));
            Gui.Until(() => students.Items[0].SubItems[3].Text == "Finished", "bob finished");
            string fetched = examdata.StaticValues.FileRecvPath + "answer-file";
            Gui.Until(() => File.Exists(fetched) && File.ReadAllBytes(fetched).Length == 2, "the file answer fetched");

            // The written answer is marked: 2.
            Gui.Do(() => students.Items[0].Selected = true);
            ListView answers = Gui.Find<ListView>(feedback, "lvAnswers");
            Gui.Until(() => answers.Items.Count == 2 && answers.Items[1].SubItems[2].Text == "Needs Marking", "the answer to mark");
            // Each answer shows the time spent on its question, as bob's row shows his.
            Assert.Equal(new[] { "00:00:05", "00:00:09" }, Gui.Get(() => answers.Items.Cast<ListViewItem>().Select(i => i.SubItems[1].Text).ToArray()));
            Gui.Do(() => answers.Items[1].Selected = true);
            Gui.Post(() => Gui.Raise(answers, "OnDoubleClick", EventArgs.Empty));
            Form mark = Gui.Dialog("Review / Mark");
            Gui.Until(() => Gui.All(mark).Any(c => c.Text == "because"), "the student's answer");
            Gui.Do(() => Gui.Find<ComboBox>(mark, "markBox").Text = "2");
            Gui.Click(mark, "btnAccept");
            Gui.Until(() => answers.Items[1].SubItems[2].Text == "2", "the mark given");

            // End Exam stops it on the student's machine.
            Gui.Click(Wizard, "btnEndExam");
            Gui.Answer("End Exam", "Yes");
            Assert.Equal("teacher\x01StopExam", bob.Next());
            Gui.Until(() => Gui.Find<SelectTaskCtrl>(Wizard) != null, "the task screen");
        }
    }

    /// <summary>A tablet gets the exam in the old format, and its answers reach the feedback screen.</summary>
    public class TabletTests : ProgramTest
    {
        [Fact]
        public void ATabletTakesTheExamInTheOldFormat()
        {
            Exams.Seed(Host.Server, "On a tablet", Environment.UserName, 120, Exams.Choice, Exams.Written);
            Link tablet = new Link(new TcpClient("127.0.0.1", Host.Port) { ReceiveTimeout = 30000 });
            tablet.Send(Link.TabletHello, "ipad1");
            Gui.Until(() => Host.StudentNames.Contains("ipad1"), "the tablet joined");
            Gui.Click(Wizard, "btnDeployExam");
            DevComponents.AdvTree.AdvTree tree = null;
            Gui.Until(() => (tree = Gui.Find<DevComponents.AdvTree.AdvTree>(Wizard)) != null && tree.Nodes.Count == 1, "the exam listed");
            Assert.Equal("iPad Compatible", Gui.Get(() => tree.Nodes[0].Cells[2].Text));
            Gui.Do(() => tree.SelectedNode = tree.Nodes[0]);
            Gui.Click(Wizard, "btnExamTaker");

            char kind;
            string xml;
            Assert.True(tablet.Read(out kind, out xml));
            Assert.Equal(Link.TabletExam, kind);
            ExamDll.Exam exam = new ExamDll.Exam();
            exam.LoadSerialize(xml);
            Assert.Equal(2, exam.ExamDuration);
            Assert.Equal(new[] { ExamDll.EQuestionType.TYPE_MULTIPLECHOICE_MANY, ExamDll.EQuestionType.TYPE_WRITTEN }, exam.Questions.Select(q => q.QuestionType).ToArray());
            Assert.Contains("Pick", exam.Questions[0].TheQuestion);

            // Once the feedback screen follows the exam, the tablet answers "yes" and moves on.
            Gui.Until(() => Gui.Find<Control>(Wizard, "lblInformation").Text.EndsWith("On a tablet"), "the exam followed");
            // Sent back as it came, nothing answered: that frame's failure is logged, the teacher goes on.
            int failures = Gui.Logged("frame A from ipad1 failed");
            tablet.Send(Link.TabletAnswers, xml);
            Gui.Until(() => Gui.Logged("frame A from ipad1 failed") > failures, "the unanswered frame's failure logged");
            exam.Questions[0].PossibleAnswers.Values.First(a => a.TheAnswer == "yes").Selected = true;
            exam.CurrentQuestionArrayNumber = 1;
            tablet.Send(Link.TabletAnswers, exam.GetSerialized());
            ListView students = Gui.Get(() => Gui.Find<ListView>(Wizard, "lvStudents"));
            Gui.Until(() => students.Items.Count == 1 && students.Items[0].SubItems[1].Text == "2 / 2" && students.Items[0].SubItems[4].Text == "1", "the tablet's answer marked");
        }
    }

    /// <summary>Pulls files as a shell does.</summary>
    public class Peer : ExamData.AbstractShell { }
}
