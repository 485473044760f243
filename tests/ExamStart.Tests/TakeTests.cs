using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using examdata.client.examProperties;
using examlib;
using ServerExam;
using Xunit;

namespace ExamStart.Tests
{
    /// <summary>
    /// Job 2 of [exam-deploy]: this process is a student's program (StudentHost, its ClientShell,
    /// the exam window); the test plays the teacher's host: it answers the student's commands
    /// from a ServerShell, pushes SendExam and StopExam, and records the student's status.
    /// </summary>
    public class TakeTests : IDisposable
    {
        readonly string Dir = Path.Combine(Path.GetTempPath(), "examstart-" + Guid.NewGuid().ToString("N"));
        readonly ServerShell server = new ServerShell();
        readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        readonly StudentHost student;
        readonly Link teacher;
        readonly BlockingCollection<string[]> status = new BlockingCollection<string[]>();

        public TakeTests()
        {
            listener.Start();
            student = Gui.Get(() => new StudentHost("amy", Dir, ((IPEndPoint)listener.LocalEndpoint).Port));
            server.SetStoreLocation(Path.Combine(Dir, "Exam"));
            serverstores.ServerExamMassStore.resetMassStore();
            teacher = new Link(listener.AcceptTcpClient());
            new Thread(Relay) { IsBackground = true }.Start();
        }

        void Relay()
        {
            char kind;
            string text;
            while (teacher.Read(out kind, out text))
            {
                if (kind != Link.Command) continue;
                if (text.StartsWith("SendToStatusClient@"))
                    status.Add(text.Split('@'));
                else
                    teacher.Send(Link.Reply, server.ExamCommand(text) ?? text.Split('@')[0]);
            }
        }

        WindowExamTaker Deploy(uint id)
        {
            string reply = server.ExamCommand("DeployExam@" + id);
            teacher.Send(Link.Push, "teacher\x01" + reply.Substring(reply.IndexOf('\x01') + 1));
            WindowExamTaker taker = null;
            Gui.Until(() => (taker = Application.OpenForms.OfType<WindowExamTaker>().FirstOrDefault(f => f.Visible)) != null, "the exam window");
            return taker;
        }

        /// <summary>The student's next status: [1] user … [5] finished, [7] question left, [8] now on, [10] answer, [11..13] file offered.</summary>
        string[] NextStatus()
        {
            string[] s;
            Assert.True(status.TryTake(out s, 30000), "no status from the student");
            return s;
        }

        [Fact]
        public void AStudentTakesTheExamAndHandsInAFile()
        {
            File.WriteAllBytes(Path.Combine(Dir, "work.txt"), new byte[] { 7, 8, 9 });
            ExamStart.Host.Ask = (command, filter) => command == "User_Open" ? Path.Combine(Dir, "work.txt") : null;
            WindowExamTaker taker = Deploy(Exams.Seed(server, "Take me", "t", 600, Exams.Choice, Exams.Written, Exams.FileAnswer));

            Gui.MouseUp(taker, "btnStart");
            Gui.Until(() => Gui.Find<Control>(taker, "ExamProgressBar").Text.EndsWith(" of 00:10:00"), "the exam timer");
            Assert.Equal("amy~" + Environment.MachineName, NextStatus()[2]);
            Gui.Do(() => taker.Close());
            Assert.True(Gui.Get(() => taker.Visible), "closing is refused while the exam runs");

            Gui.Do(() => Gui.All(taker).OfType<CheckBox>().First(c => c.Text == "yes").Checked = true);
            Gui.MouseUp(taker, "btnNext");
            string[] s = NextStatus();
            Assert.Equal(new[] { "0", "1" }, new[] { s[8], s[9] });
            examdata.client.examProperties.Question choice = Exams.Choice(0);
            examdata.client.examProperties.answers.AnswerUtils.populateFromStudentXML(s[11], choice);
            Assert.Equal(1, choice.answerDetail.mark());
            Gui.Until(() => Gui.Find<TextBoxBase>(taker, "EssayTextBox") != null, "the written question");
            Gui.Do(() => Gui.Find<TextBoxBase>(taker, "EssayTextBox").Text = "because");
            Gui.MouseUp(taker, "btnPrev");
            Assert.Contains("because", NextStatus()[11]);
            // Jump: a click on the third question's number.
            Gui.Do(() =>
            {
                Control numbers = Gui.Find<Control>(taker, "panel2");
                Cursor.Position = numbers.PointToScreen(new Point(2 * 48 + 24, 16));
                Gui.Raise(numbers, "OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0));
            });
            Assert.Equal("2", NextStatus()[9]);
            Gui.Click(taker, "btnChoose");
            Gui.MouseUp(taker, "btnFinish");
            Gui.Answer("Finish", "Yes");

            s = NextStatus();
            Assert.Equal(new[] { "True", "2" }, new[] { s[6], s[8] });
            string got = Path.Combine(Dir, "teacher", s[12]);
            new Peer().FilePull(int.Parse(s[14]), s[13].Split(','), got);
            Assert.Equal(new byte[] { 7, 8, 9 }, File.ReadAllBytes(got));
            Gui.Until(() => taker.IsDisposed, "the exam window closed");
        }

        [Fact]
        public void TheExamEndsOnTimeOutAndOnTheTeachersStop()
        {
            WindowExamTaker taker = Deploy(Exams.Seed(server, "Quick", "t", 1, Exams.Choice));
            Gui.MouseUp(taker, "btnStart");
            Gui.Until(() => Gui.Find<Control>(taker, "BlockPanel").Visible, "the time-out");
            while (NextStatus()[6] != "True") { }
            Gui.Do(() => taker.Close());
            Gui.Until(() => !taker.Visible, "closing allowed once timed out");

            // A question allowed one second times out; the teacher's StopExam ends the exam.
            taker = Deploy(Exams.Seed(server, "Stopped", "t", -1, id => { Question q = Exams.Choice(id); q.answerDetail.TimeAllowed = 1; return q; }));
            Gui.MouseUp(taker, "btnStart");
            NextStatus();
            Gui.Until(() => Gui.Find<Button>(taker, "QuestBlocker").Visible, "the question timed out");
            teacher.Send(Link.Push, "teacher\x01StopExam");
            while (NextStatus()[6] != "True") { }
            Gui.Until(() => taker.IsDisposed, "the exam window closed");
        }

        [Fact]
        public void EveryQuestionTypeIsShownToTheStudent()
        {
            string[] types = { "MultiChoice", "DragDrop", "DropDown", "Essay", "HotSpot", "Match", "OrderRank", "ColourPic", "Attach" };
            WindowExamTaker taker = Deploy(Exams.Seed(server, "Every type", "t", -1, types.Select(t => (Func<uint, Question>)(id =>
                new Question(id, null) { questionDetail = new QuestionDetail(null, "Q " + t, null), answerDetail = Question.getAnswer(null, t) })).ToArray()));
            Gui.MouseUp(taker, "btnStart");
            for (int i = 0; i < types.Length; i++)
            {
                Assert.Equal("" + i, NextStatus()[9]);
                Gui.Until(() => Gui.Find<Control>(taker, "QuestionTextLabel").Text == "Q " + types[i], "question " + types[i]);
                Gui.MouseUp(taker, i < types.Length - 1 ? "btnNext" : "btnFinish");
            }
            Gui.Answer("Finish", "Yes");
            Assert.Equal("True", NextStatus()[6]);
        }

        public void Dispose()
        {
            ExamStart.Host.Ask = null;
            Gui.Do(() =>
            {
                foreach (Form f in Application.OpenForms.OfType<WindowExamTaker>().ToArray()) f.Dispose();
                student.Dispose();
            });
            server.ForceSave();
            listener.Stop();
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
