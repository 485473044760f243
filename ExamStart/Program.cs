using System;
using System.IO;
using System.Windows.Forms;

namespace ExamStart
{
    /// <summary>
    /// ExamStart teacher [port] [data folder]          the teacher: server, wizard, students join on port
    /// ExamStart student name [port] [data folder]     a student joined to the teacher on port
    /// ExamStart editor [data folder]                  the stand-alone exam editor
    /// The port defaults to 30010, the data folder to the program's folder (a student's to
    /// students/name under it).
    /// </summary>
    static class Program
    {
        public const int DefaultPort = 30010;

        [STAThread]
        static int Main(string[] args)
        {
            string exeDir = Path.GetDirectoryName(Application.ExecutablePath);
            string mode = args.Length > 0 ? args[0] : "teacher";
            switch (mode)
            {
                case "teacher":
                    using (TeacherHost t = new TeacherHost(Arg(args, 2, exeDir), Port(args, 1)))
                        Application.Run(t.Wizard);
                    return 0;
                case "student":
                    if (args.Length < 2) break;
                    using (StudentHost s = new StudentHost(args[1], Arg(args, 3, Path.Combine(exeDir, "students", args[1])), Port(args, 2)))
                        Application.Run(s.Parent);
                    return 0;
                case "editor":
                    using (EditorHost e = new EditorHost(Arg(args, 1, exeDir)))
                        Application.Run(e.Wizard);
                    return 0;
            }
            Console.Error.WriteLine("usage: ExamStart teacher [port] [data folder] | student name [port] [data folder] | editor [data folder]");
            return 2;
        }

        private static string Arg(string[] args, int i, string dflt)
        {
            return args.Length > i ? args[i] : dflt;
        }

        private static int Port(string[] args, int i)
        {
            return args.Length > i ? int.Parse(args[i]) : DefaultPort;
        }
    }
}
