using System;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Text;
using System.Xml;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using utils;
using ServerExam;
using serverstores;
using Xunit;

// The server store is one static instance behind static paths: tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace serverstores.Tests
{
    /// <summary>A ServerShell on a store folder of the test's own, removed afterwards.</summary>
    public abstract class StoreTest : IDisposable
    {
        protected readonly string Dir = Path.Combine(Path.GetTempPath(), "examstore-" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        protected readonly ServerShell Shell;

        protected StoreTest()
        {
            StaticValues.FileSendPath = Dir + "send" + Path.DirectorySeparatorChar;
            StaticValues.FileRecvPath = Dir + "recv" + Path.DirectorySeparatorChar;
            ServerExamMassStore.resetMassStore();
            Shell = new ServerShell();
            Shell.SetStoreLocation(Dir + "store");
        }

        /// <summary>Sends "Cmd@arg@…" and returns the result after "Cmd" + (char)1, or null.</summary>
        protected string Cmd(params object[] parts)
        {
            string reply = Shell.ExamCommand(string.Join("@", parts));
            if (reply == null) return null;
            Assert.StartsWith(parts[0] + "\u0001", reply);
            return reply.Substring(parts[0].ToString().Length + 1);
        }

        /// <summary>An object's XML as the client sends it in update commands.</summary>
        protected static string Xml(ITaltetraSerializer item)
        {
            var sw = new StringWriter();
            using (var xw = new XmlTextWriter(sw)) item.XmlSerialize(xw);
            return sw.ToString();
        }

        /// <summary>The Base64 UTF-8 text of GetExamSum and GetGradingSummary.</summary>
        protected static string Decode(string base64)
        {
            return Encoding.UTF8.GetString(Convert.FromBase64String(base64));
        }

        /// <summary>A valid multiple-choice question: two answers, the first correct.</summary>
        protected static Question MultiChoiceQuestion(uint id, string text)
        {
            var q = new Question(id, null) { questionDetail = new QuestionDetail(null, text, null) };
            var mc = new MultiChoice(null);
            mc.addAnswer(new Item(null, "yes"), 0, true);
            mc.addAnswer(new Item(null, "no"), 1, false);
            q.answerDetail = mc;
            return q;
        }

        /// <summary>The bytes of a small PNG image.</summary>
        protected static byte[] Png(int w, int h)
        {
            using (var bmp = new Bitmap(w, h))
            using (var ms = new MemoryStream())
            {
                bmp.SetPixel(1, 1, Color.Red);
                bmp.Save(ms, ImageFormat.Png);
                return ms.ToArray();
            }
        }

        public void Dispose()
        {
            Shell.ForceSave();
            ServerExamMassStore.resetMassStore();
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
