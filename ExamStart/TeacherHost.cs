using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using ServerExam;

namespace ExamStart
{
    /// <summary>
    /// The teacher's machine: the exam server (ServerShell) and the teacher's ClientShell in one
    /// process, the wizard window, and a loopback port the students join on. Every command, the
    /// teacher's or a student's, goes to the server in the order sent, on one worker thread, and
    /// its reply back to whoever sent it, off the GUI thread. A student's status goes to the
    /// teacher's shell (the feedback screen); a deployed exam and StopExam go to the students.
    /// </summary>
    public class TeacherHost : Host
    {
        /// <summary>Commands the shell sends without waiting for a reply.</summary>
        private static readonly HashSet<string> NoReply = new HashSet<string> {
            "DeployExam", "updateQuesion", "updateGrade", "updateFile", "updateExam", "SendToStatusClient", "CancelFile" };

        public readonly ServerShell Server;
        public readonly ExamWizardWindow Wizard;
        public readonly int Port;
        private readonly TcpListener listener;
        private readonly List<Link> students = new List<Link>();
        private readonly BlockingCollection<Action> queue = new BlockingCollection<Action>();

        public TeacherHost(string dataDir, int port) : base("teacher", Environment.UserName, dataDir)
        {
            Server = new ServerShell();
            Server.SetStoreLocation(Path.Combine(Path.GetFullPath(dataDir), "Exam"));
            serverstores.ServerExamMassStore.resetMassStore();

            Thread worker = new Thread(() => { foreach (Action a in queue.GetConsumingEnumerable()) a(); });
            worker.IsBackground = true;
            worker.Start();
            Shell.MessageToSend += (s, e) => { Post(null, e.Message); return "TRUE"; };

            Wizard = new ExamWizardWindow(Parent, Shell);
            DialogOwner = Wizard;
            Wizard.evDeploy += OnDeploy;
            Wizard.EndExam += (s, e) => PushToStudents("StopExam");

            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            Thread accept = new Thread(AcceptStudents);
            accept.IsBackground = true;
            accept.Start();
        }

        /// <summary>The names of the joined students.</summary>
        public List<string> StudentNames
        {
            get
            {
                List<string> names = new List<string>();
                lock (students) foreach (Link l in students) names.Add(l.Name);
                return names;
            }
        }

        private void AcceptStudents()
        {
            while (true)
            {
                TcpClient c;
                try { c = listener.AcceptTcpClient(); }
                catch (SocketException) { return; }
                catch (ObjectDisposedException) { return; }
                Thread t = new Thread(() => Serve(new Link(c)));
                t.IsBackground = true;
                t.Start();
            }
        }

        private void Serve(Link link)
        {
            char kind;
            string text;
            while (link.Read(out kind, out text))
            {
                if (kind == Link.Hello || kind == Link.TabletHello)
                {
                    link.Name = text;
                    link.Tablet = kind == Link.TabletHello;
                    lock (students) students.Add(link);
                }
                else if (kind == Link.Command)
                    Post(link, text);
                else if (kind == Link.TabletAnswers)
                {
                    // Off the reader thread: the shell reads them into the feedback screen.
                    string answers = text;
                    ThreadPool.QueueUserWorkItem(o => HandleFrame(link.Name, Link.TabletAnswers, () => Shell.IPadResponse(ref answers, link.Name)));
                }
            }
            lock (students) students.Remove(link);
        }

        /// <summary>
        /// Queues a command for the server. CancelFile goes at once: it stops the AddFile the
        /// worker is running.
        /// </summary>
        private void Post(Link from, string message)
        {
            string command = message.Split('@')[0];
            if (command == "CancelFile")
            {
                Server.ExamCommand(message);
                return;
            }
            queue.Add(() => HandleFrame(from == null ? "the teacher" : from.Name, Link.Command, () => Run(from, command, message)));
        }

        private void Run(Link from, string command, string message)
        {
            string reply = Server.ExamCommand(message);
            if (command == "SendToStatusClient")
            {
                // "SendToStatusClient" \x01 "SendToStatusClient@fields…" → the teacher's feedback.
                if (reply != null)
                    Shell.CommandToClient((from == null ? "teacher" : from.Name) + reply.Substring(command.Length));
                return;
            }
            if (NoReply.Contains(command)) return;
            // A command the server does not answer still gets its name back, so the shell stops
            // waiting (and returns null).
            if (reply == null) reply = command;
            if (from == null)
                Shell.CommandResponse(ref reply);
            else
                from.Send(Link.Reply, reply);
        }

        /// <summary>
        /// The wizard's deploy: the server packs the exam and offers its files; the exam goes to
        /// every joined student and to the teacher's shell, whose feedback screen then follows it.
        /// </summary>
        private void OnDeploy(object sender, DeployEventArgs e)
        {
            uint id = e.examID;
            queue.Add(() =>
            {
                string reply = Server.ExamCommand("DeployExam@" + id);
                if (reply == null) return;
                string sendExam = reply.Substring(reply.IndexOf('\x01') + 1);
                List<string> names = StudentNames;
                Wizard.Invoke(new Action(() => Wizard.ExamDeploySent(names)));
                PushToStudents(sendExam);
                Shell.CommandToClient("teacher\x01" + sendExam);
                // Tablets take the exam in the old format, when it has only questions they show.
                ThreadPool.QueueUserWorkItem(o =>
                {
                    if (!StudentLinks(true).Any() || !Shell.isExamIPADCompatable(id)) return;
                    string xml = Shell.GetIPADxmlFromID(id);
                    foreach (Link l in StudentLinks(true)) l.Send(Link.TabletExam, xml);
                });
            });
        }

        private List<Link> StudentLinks(bool tablets)
        {
            lock (students) return students.Where(l => l.Tablet == tablets).ToList();
        }

        private void PushToStudents(string command)
        {
            foreach (Link l in StudentLinks(false))
                l.Send(Link.Push, "teacher\x01" + command);
        }

        public override void Dispose()
        {
            listener.Stop();
            lock (students) foreach (Link l in students) l.Close();
            queue.CompleteAdding();
            Server.ForceSave();
            base.Dispose();
        }
    }
}
