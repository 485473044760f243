using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using ClientExam;
using examdata;

namespace ExamStart
{
    /// <summary>
    /// What every mode shares: the exam folders under one data folder, the GUI thread's name,
    /// the one ClientShell of the process on a parent control whose handle exists, and the
    /// dialogs the shell asks its host for (Impersonate: open, save, choose a folder, run).
    /// </summary>
    public abstract class Host : IDisposable
    {
        /// <summary>Answers a file or folder dialog: (command, filter or description) → path.</summary>
        public static Func<string, string, string> Ask;
        /// <summary>Opens a file with this machine's opener.</summary>
        public static Action<string> Opener = OpenWithSystem;

        public readonly Form Parent;
        public readonly ClientShell Shell;
        /// <summary>The window that owns the dialogs.</summary>
        protected Form DialogOwner;

        protected Host(string name, string userName, string dataDir)
        {
            UseDataFolder(dataDir);
            // ClientShell refuses to send from a thread named "GUI", and replies are invoked onto it.
            if (System.Threading.Thread.CurrentThread.Name == null)
                System.Threading.Thread.CurrentThread.Name = "GUI";
            Parent = new Form();
            Parent.Text = "Taltetra - " + name;
            IntPtr handle = Parent.Handle;
            DialogOwner = Parent;
            Shell = ClientShell.getClientShell(name, Parent, userName, Environment.MachineName);
            Shell.ImpersonateDialog += OnImpersonate;
        }

        /// <summary>
        /// Points the exam folders under dir, and the file transfers at this machine.
        /// </summary>
        private static void UseDataFolder(string dir)
        {
            string sep = "" + Path.DirectorySeparatorChar;
            dir = Path.GetFullPath(dir);
            StaticValues.FileSendPath = Path.Combine(dir, "TaltetraExamSend") + sep;
            StaticValues.FileRecvPath = Path.Combine(StaticValues.FileSendPath, "client") + sep;
            StaticValues.StandAloneMassStoreDir = Path.Combine(dir, "StandaloneExamMassStore") + sep;
            StaticValues.TransferAddress = "127.0.0.1";
        }

        private void OnImpersonate(object sender, EventArgs e)
        {
            object[] args = sender as object[];
            if (args == null || args.Length == 0) return;
            string arg = args.Length > 1 ? args[1] as string : null;
            switch (args[0] as string)
            {
                case "User_Open":
                case "User_Save":
                case "User_SelectFolder":
                    Shell.ImpersonateResultStr = Ask != null ? Ask((string)args[0], arg)
                        : ClientShell.showFileDialog(DialogOwner, (string)args[0], arg ?? "");
                    break;
                case "User_Run":
                    if (arg != null) Opener(arg);
                    Shell.ImpersonateResultStr = arg;
                    break;
            }
        }

        /// <summary>
        /// Handles one frame that came in from another machine. A frame whose handling throws is
        /// logged and the host goes on serving, as the console and agent it stands for do.
        /// </summary>
        protected static void HandleFrame(string from, char kind, Action handle)
        {
            try { handle(); }
            catch (Exception ex)
            {
                utils.Log.LogMessage("exam.start", utils.LogLevel.Error, "frame {0} from {1} failed: {2}", kind, from, ex);
            }
        }

        private static void OpenWithSystem(string path)
        {
            if (Environment.OSVersion.Platform == PlatformID.Unix)
                Process.Start("xdg-open", "\"" + path + "\"");
            else
                Process.Start(path);
        }

        public virtual void Dispose()
        {
            Shell.ImpersonateDialog -= OnImpersonate;
            Shell.Dispose();
            clientstores.ClientExamMassStore.ClearMassStore();
            Parent.Dispose();
        }
    }

    /// <summary>The stand-alone editor: the wizard on a store file of the user's, no server.</summary>
    public class EditorHost : Host
    {
        public readonly ExamWizardWindow Wizard;

        public EditorHost(string dataDir) : base("editor", Environment.UserName, dataDir)
        {
            Wizard = new ExamWizardWindow(Parent, Shell, true);
            DialogOwner = Wizard;
        }
    }
}
