using System.IO;
using System.Net.Sockets;
using System.Text;

namespace ExamStart
{
    /// <summary>
    /// One teacher–student connection over loopback TCP. Each frame is a kind and a text:
    /// 'H' the student (user~computer, first frame), 'C' a command the student's shell sends,
    /// 'R' the reply to it, 'P' a command the teacher pushes to the student's shell.
    /// A tablet joins with 'T' (its name) instead; it gets the exam as 'X' (the old ExamDll
    /// exam XML) and sends its answers back as 'A' (the same XML, answered).
    /// </summary>
    public class Link
    {
        public const char Hello = 'H', Command = 'C', Reply = 'R', Push = 'P';
        public const char TabletHello = 'T', TabletExam = 'X', TabletAnswers = 'A';

        private readonly TcpClient client;
        private readonly BinaryReader reader;
        private readonly BinaryWriter writer;
        public string Name;
        public bool Tablet;

        public Link(TcpClient client)
        {
            this.client = client;
            NetworkStream s = client.GetStream();
            reader = new BinaryReader(s, Encoding.UTF8);
            writer = new BinaryWriter(s, Encoding.UTF8);
        }

        /// <summary>Sends a frame; one to a side that has gone is dropped.</summary>
        public void Send(char kind, string text)
        {
            try
            {
                lock (writer)
                {
                    writer.Write(kind);
                    writer.Write(text ?? "");
                    writer.Flush();
                }
            }
            catch (IOException) { }
            catch (System.ObjectDisposedException) { }
        }

        /// <summary>The next frame; false once the other side has gone.</summary>
        public bool Read(out char kind, out string text)
        {
            try
            {
                kind = reader.ReadChar();
                text = reader.ReadString();
                return true;
            }
            catch (IOException) { }
            catch (System.ObjectDisposedException) { }
            kind = '\0';
            text = null;
            return false;
        }

        public void Close()
        {
            client.Close();
        }
    }
}
