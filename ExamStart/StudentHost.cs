using System.Drawing;
using System.Net.Sockets;
using System.Threading;
using System.Windows.Forms;

namespace ExamStart
{
    /// <summary>
    /// A student's machine: its own process and ClientShell, joined to the teacher over loopback.
    /// The shell's commands go to the teacher, the replies come back to it, and what the teacher
    /// pushes (SendExam, StopExam) is handed to it; the shell opens the exam window itself.
    /// </summary>
    public class StudentHost : Host
    {
        private readonly Link link;

        public StudentHost(string name, string dataDir, int port) : base(name, name, dataDir)
        {
            Parent.ClientSize = new Size(360, 80);
            Parent.Controls.Add(new Label { Dock = DockStyle.Fill, TextAlign = ContentAlignment.MiddleCenter,
                Text = name + ": " + ClientExam.ClientShell.getLanguagePhrase("Waiting for the teacher's exam") });

            link = new Link(new TcpClient("127.0.0.1", port));
            // Named as the shell names the student in its status: user~computer.
            link.Send(Link.Hello, Shell.strUserName + "~" + Shell.strComputerName);
            Shell.MessageToSend += (s, e) => { link.Send(Link.Command, e.Message); return "TRUE"; };
            Thread reader = new Thread(Receive);
            reader.IsBackground = true;
            reader.Start();
        }

        private void Receive()
        {
            char kind;
            string text;
            while (link.Read(out kind, out text))
                HandleFrame("the teacher", kind, () =>
                {
                    if (kind == Link.Reply)
                        Shell.CommandResponse(ref text);
                    else if (kind == Link.Push)
                        Shell.CommandToClient(text);
                });
        }

        public override void Dispose()
        {
            link.Close();
            base.Dispose();
        }
    }
}
