using System;
using System.Collections.Concurrent;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls.Draggable;
using examlib.UserControls.HotSpotUI;
using examlib.UserControls.PaintControls;
using examlib;
using ServerExam;
using Xunit;

namespace ExamStart.Tests
{
    /// <summary>
    /// This process is a student's program (StudentHost, its ClientShell,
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
            uint exam = Exams.Seed(server, "Take me", "t", 600, Exams.Choice, Exams.Written, Exams.FileAnswer);
            // A question's text with the '@' that separates the message's fields.
            serverstores.ServerExamMassStore.getServerExamMassStore().getExam(exam).GetQuestionByIndexInThisExam(0).questionDetail.text = "Pick @ once";
            WindowExamTaker taker = Deploy(exam);

            Gui.MouseUp(taker, "btnStart");
            Gui.Until(() => Gui.Find<Control>(taker, "ExamProgressBar").Text.EndsWith(" of 00:10:00"), "the exam timer");
            Assert.Equal("amy~" + Environment.MachineName, NextStatus()[2]);
            Gui.Do(() => taker.Close());
            Assert.True(Gui.Get(() => taker.Visible), "closing is refused while the exam runs");

            CheckBox yes = Gui.Get(() => Gui.All(taker).OfType<CheckBox>().First(c => c.Text == "yes"));
            Assert.True(Gui.Get(() => Gui.OnScreen(yes, taker)), "the question is on screen");
            Assert.Equal("Pick @ once", Gui.Get(() => Gui.Find<Control>(taker, "QuestionTextLabel").Text));
            Gui.Do(() => yes.Checked = true);
            Gui.MouseUp(taker, "btnNext");
            string[] s = NextStatus();
            Assert.Equal(new[] { "0", "1" }, new[] { s[8], s[9] });
            examdata.client.examProperties.Question choice = Exams.Choice(0);
            examdata.client.examProperties.answers.AnswerUtils.populateFromStudentXML(s[11], choice);
            Assert.Equal(1, choice.answerDetail.mark());
            Gui.Until(() => Gui.Find<TextBoxBase>(taker, "EssayTextBox") != null, "the written question");
            Gui.Do(() => Gui.Find<TextBoxBase>(taker, "EssayTextBox").Text = "because @ noon");
            Gui.MouseUp(taker, "btnPrev");
            Question written = Exams.Written(1);
            AnswerUtils.populateFromStudentXML(NextStatus()[11], written);
            Assert.Equal("because @ noon", ((Essay)written.answerDetail).UserText);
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
            // End Exam reaches the closed window too: there is no exam left to stop, and nothing fails.
            int failures = Gui.Logged("frame P from the teacher failed");
            teacher.Send(Link.Push, "teacher\x01StopExam");

            // A question allowed one second times out; the teacher's StopExam ends the exam.
            taker = Deploy(Exams.Seed(server, "Stopped", "t", -1, id => { Question q = Exams.Choice(id); q.answerDetail.TimeAllowed = 1; return q; }));
            Assert.Equal(failures, Gui.Logged("frame P from the teacher failed"));
            Gui.MouseUp(taker, "btnStart");
            NextStatus();
            Gui.Until(() => Gui.Find<Button>(taker, "QuestBlocker").Visible, "the question timed out");
            teacher.Send(Link.Push, "teacher\x01StopExam");
            while (NextStatus()[6] != "True") { }
            Gui.Until(() => taker.IsDisposed, "the exam window closed");
        }

        /// <summary>A question of the type, with an item and a box, an area, a pair, an order to answer.</summary>
        static Question Make(uint id, string type)
        {
            ItemLocation At(int x, string text) => new ItemLocation(null, new Point(x, 10), new Size(60, 30), text, uint.MaxValue);
            AnswerDetail a = Question.getAnswer(null, type);
            switch (a)
            {
                case DragDrop d: d.addAnswer(At(10, "cat"), 0); d.UserAnswers.Add(At(150, null)); d.addCorrectAnswer(At(150, "cat")); break;
                case HotSpot h: h.addAnswer(new ItemArea(null, new[] { PointF.Empty, new PointF(40, 0), new PointF(0, 40) }, Color.Red, null, uint.MaxValue), 0, true); break;
                case Match m: m.addAnswer(At(10, "dog"), 0); m.addAnswer(At(150, "bone"), 1); m.addCorrectAnswer(0, 1); break;
                case OrderRank o: o.addAnswer(new Item(null, "2nd")); o.addAnswer(new Item(null, "1st")); o.setCorrArray(new[] { 1, 0 }); o.setUserArray(new[] { 0, 1 }); break;
            }
            return new Question(id, null) { questionDetail = new QuestionDetail(null, "Q " + type, null), answerDetail = a };
        }

        /// <summary>Whether the controls that the test works for this type are all there.</summary>
        static bool Made(Control[] c, string type)
        {
            switch (type)
            {
                case "DragDrop":
                case "Match": return c.Count(x => x is DraggableItemControl || x is PictureBox && x.Tag is int) >= 2;
                case "HotSpot": return c.OfType<HotSpotCtrl>().Count() == 1;
                case "OrderRank": return c.OfType<CheckBox>().Count(b => b.Tag is int) >= 2;
                case "ColourPic": return c.OfType<ColorBlock>().Any(b => b.color.ToArgb() == Color.Red.ToArgb());
                default: return true;
            }
        }

        [Fact]
        public void EveryQuestionTypeIsShownAndAnsweredThroughTheStudentsWindow()
        {
            string[] types = { "MultiChoice", "DragDrop", "DropDown", "Essay", "HotSpot", "Match", "OrderRank", "ColourPic", "Attach" };
            WindowExamTaker taker = Deploy(Exams.Seed(server, "Every type", "t", -1, types.Select(t => (Func<uint, Question>)(id => Make(id, t))).ToArray()));
            Func<int, int, MouseEventArgs> left = (x, y) => new MouseEventArgs(MouseButtons.Left, 1, x, y, 0);
            Gui.MouseUp(taker, "btnStart");
            string[] s = NextStatus();
            for (int i = 0; i < types.Length; i++)
            {
                Assert.Equal("" + i, s[9]);
                // The answer's controls are made after the question's text, in later messages.
                Control[] c = null;
                Gui.Until(() => Gui.Find<Control>(taker, "QuestionTextLabel").Text == "Q " + types[i] && (types[i] != "ColourPic" || Gui.Find<PictureBox>(taker, "pictureBox1").Image != null) && Made(c = Gui.All(taker).ToArray(), types[i]), "question " + types[i]);
                bool entered = false;
                Gui.Post(() =>
                {
                    switch (types[i])
                    {
                        case "DragDrop":  // "cat" dragged onto the empty box, "dog" onto "bone"
                        case "Match":
                            Control[] ends = c.Where(x => x is DraggableItemControl || x is PictureBox && x.Tag is int).OrderBy(x => x.Left).ToArray();
                            Cursor.Position = ends[1].PointToScreen(new Point(5, 5));
                            foreach (string on in new[] { "OnMouseDown", "OnMouseMove", "OnMouseUp" })
                                Gui.Raise(ends[0], on, left(on == "OnMouseDown" ? 5 : 5 + ends[1].Left - ends[0].Left, 5));
                            break;
                        case "HotSpot":  // a click inside the area
                            Cursor.Position = c.OfType<HotSpotCtrl>().Single().PointToScreen(new Point(10, 5));
                            Gui.Raise(Gui.Find<MyPanel>(c.OfType<HotSpotCtrl>().Single()), "OnMouseClick", left(10, 5));
                            break;
                        case "OrderRank":  // "2nd" pressed (its drag loop runs), dropped on "1st", the button released
                            CheckBox[] o = c.OfType<CheckBox>().Where(b => b.Tag is int).OrderBy(b => b.Top).ToArray();
                            Cursor.Position = o[1].PointToScreen(new Point(20, 20));
                            Gui.Post(() =>
                            {
                                foreach (string on in new[] { "OnDragEnter", "OnDragDrop" }) Gui.Raise(o[1], on, new DragEventArgs(null, 1, 0, 0, DragDropEffects.Move, 0));
                                MethodInfo post = typeof(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethods(BindingFlags.NonPublic | BindingFlags.Static).First(m => m.Name == "PostMessage" && m.GetParameters().Length == 4);
                                post.Invoke(null, new object[] { o[0].Handle, Enum.ToObject(post.GetParameters()[1].ParameterType, 0x202), IntPtr.Zero, IntPtr.Zero });  // WM_LBUTTONUP
                            });
                            Gui.Raise(o[0], "OnMouseDown", left(5, 5));
                            break;
                        case "ColourPic":  // red picked from the palette, a line drawn
                            Gui.Raise(c.OfType<ColorBlock>().First(b => b.color.ToArgb() == Color.Red.ToArgb()), "OnMouseUp", left(2, 2));
                            Gui.Raise(c.First(p => p.Name == "pictureBox1"), "OnMouseDown", left(5, 5));
                            Gui.Raise(c.First(p => p.Name == "pictureBox1"), "OnMouseMove", left(30, 5));
                            break;
                    }
                    entered = true;
                });
                Gui.Until(() => entered, "the answer entered");
                Gui.MouseUp(taker, i < types.Length - 1 ? "btnNext" : "btnFinish");
                if (i == types.Length - 1) Gui.Answer("Finish", "Yes");
                s = NextStatus();
                // The teacher's copy: the marks of the placed, clicked, matched, ordered items; the red line.
                Question q = Make(0, types[i]);
                AnswerUtils.populateFromStudentXML(s[11], q);
                if (q.answerDetail is ColourPic drawn)
                    Assert.Equal(Color.Red.ToArgb(), ((Bitmap)drawn.resultingImg).GetPixel(15, 5).ToArgb());
                else if (new[] { "DragDrop", "HotSpot", "Match", "OrderRank" }.Contains(types[i]))
                    Assert.Equal(types[i] + " 1", types[i] + " " + q.answerDetail.mark());
            }
            Assert.Equal("True", s[6]);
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
