using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using ExamStart;
using Xunit;

// One ClientShell per process, one server store: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace ExamStart.Tests
{
    /// <summary>
    /// A GUI thread (named "GUI", as the program's) running a message loop; the test thread works
    /// its windows through it the way a user would: clicks, typing, answering dialogs.
    /// </summary>
    public static class Gui
    {
        private static readonly Form anchor = Start();

        private static Form Start()
        {
            // The program's work items (export, file pulls) wait on one another: enough pool
            // threads at once, as Mono adds them slowly while the machine is busy.
            ThreadPool.SetMinThreads(16, 16);
            Form f = null;
            Exception failed = null;
            ManualResetEvent ready = new ManualResetEvent(false);
            Thread t = new Thread(() =>
            {
                Thread.CurrentThread.Name = "GUI";
                Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
                Application.ThreadException += (s, e) => { lock (Errors) Errors.Add(e.Exception); };
                try
                {
                    f = new Form();
                    IntPtr h = f.Handle;
                }
                catch (Exception ex) { failed = ex; }
                ready.Set();
                if (failed == null) Application.Run();
            });
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            if (!ready.WaitOne(60000) || failed != null)
                throw new InvalidOperationException("the GUI thread did not start", failed);
            return f;
        }

        /// <summary>What the windows threw on the GUI thread (the program would show it in a box).</summary>
        public static readonly List<Exception> Errors = new List<Exception>();

        public static T Get<T>(Func<T> f) { return (T)anchor.Invoke(f); }
        public static void Do(Action a) { anchor.Invoke(a); }
        /// <summary>Runs without waiting: for clicks that open a modal dialog.</summary>
        public static void Post(Action a)
        {
            anchor.BeginInvoke(new Action(() =>
            {
                try { a(); }
                catch (Exception ex) { lock (Errors) Errors.Add(ex); }
            }));
        }

        public static void Until(Func<bool> cond, string what, int ms = 60000)
        {
            DateTime end = DateTime.Now.AddMilliseconds(ms);
            while (!Get(cond))
            {
                lock (Errors)
                    if (Errors.Count > 0)
                    {
                        Exception ex = Errors[0];
                        Errors.Clear();
                        throw new Exception("the windows threw while waiting for: " + what, ex);
                    }
                if (DateTime.Now > end)
                    throw new TimeoutException("waited for: " + what + "; open: " + Get(() => string.Join(" | ",
                        Application.OpenForms.Cast<Form>().Where(f => f.Visible).Select(f => f.Text + ": " +
                            Message(f).Replace("\n", ",")))));
                Thread.Sleep(100);
            }
        }

        /// <summary>
        /// Whether the control's window lies inside the form's on screen, following Mono's own
        /// window parents (a window can be left in Mono's hidden parking window).
        /// </summary>
        public static bool OnScreen(Control c, Form f)
        {
            Type hwnd = typeof(Control).Assembly.GetType("System.Windows.Forms.Hwnd");
            Func<IntPtr, object> of = h => hwnd.GetMethod("ObjectFromHandle").Invoke(null, new object[] { h });
            object top = of(f.Handle);
            for (object w = of(c.Handle); w != null; w = hwnd.GetProperty("Parent").GetValue(w))
                if (w == top) return true;
            return false;
        }

        /// <summary>How often the text stands in the errors the program logged (utils Log).</summary>
        public static int Logged(string text)
        {
            string file = utils.Log.ErrorLoggingFile;
            return File.Exists(file) ? File.ReadAllText(file).Split(new[] { text }, StringSplitOptions.None).Length - 1 : 0;
        }

        /// <summary>Every control under root, depth first.</summary>
        public static IEnumerable<Control> All(Control root)
        {
            foreach (Control c in root.Controls)
            {
                yield return c;
                foreach (Control d in All(c)) yield return d;
            }
        }

        /// <summary>The visible control of type T named name (any name if null) under root, or null.</summary>
        public static T Find<T>(Control root, string name = null) where T : Control
        {
            return All(root).OfType<T>().FirstOrDefault(c => (name == null || c.Name == name) && !c.IsDisposed);
        }

        /// <summary>Waits for the control, then clicks it on the GUI thread without waiting.</summary>
        public static void Click(Form f, string name)
        {
            Button b = null;
            Until(() => (b = Find<Button>(f, name)) != null && b.Visible && b.Enabled, "button " + name);
            Post(() => b.PerformClick());
        }

        /// <summary>Waits for the button that reads text, then clicks it without waiting.</summary>
        public static void ClickText(Control root, string text)
        {
            Button b = null;
            Until(() => (b = All(root).OfType<Button>().FirstOrDefault(c => c.Text == text && c.Visible && c.Enabled)) != null, "button " + text);
            Post(() => b.PerformClick());
        }

        /// <summary>Raises a control's mouse-up (the wizard's buttons act on it), without waiting.</summary>
        public static void MouseUp(Control root, string name)
        {
            Control c = null;
            Until(() => (c = Find<Control>(root, name)) != null && c.Visible && c.Enabled, "control " + name);
            Post(() => Raise(c, "OnMouseUp", new MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)));
        }

        /// <summary>Calls a control's protected On… method, as its window would.</summary>
        public static void Raise(Control c, string method, EventArgs e)
        {
            typeof(Control).GetMethod(method, System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(c, new object[] { e });
        }

        /// <summary>The open form captioned caption (or "Taltetra - " caption), once one shows.</summary>
        public static Form Dialog(string caption)
        {
            Form d = null;
            Until(() => (d = Application.OpenForms.Cast<Form>().LastOrDefault(
                f => f.Visible && (f.Text == caption || f.Text == "Taltetra - " + caption))) != null, "dialog " + caption);
            return d;
        }

        /// <summary>A message box's text (Mono's box paints it rather than using a label).</summary>
        public static string Message(Form box)
        {
            return string.Join("\n", All(box).Select(c => c.Text).Concat(box.GetType()
                .GetFields(System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(box))).Where(t => t != null));
        }

        /// <summary>Answers a file dialog (Mono's own form): the path typed in, then its button.</summary>
        public static void FileDialog(string caption, string path, string button)
        {
            Form dialog = Dialog(caption);
            Do(() => All(dialog).OfType<ComboBox>().First(c => c.Visible && c.DropDownStyle == ComboBoxStyle.DropDown).Text = path);
            Answer(caption, button);
        }

        static Gui()
        {
            // Mono's file dialogs open on the desktop folder and refuse to work without one.
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
        }

        /// <summary>Clicks the dialog's button that reads text.</summary>
        public static void Answer(string caption, string text)
        {
            Form d = Dialog(caption);
            Post(() => All(d).OfType<Button>().First(b => b.Text.Replace("&", "") == text).PerformClick());
        }
    }

    /// <summary>
    /// The program on a data folder of the test's own, its wizard shown: the teacher's (server,
    /// students' port) or the stand-alone editor's.
    /// </summary>
    public abstract class ProgramTest : IDisposable
    {
        private static readonly Action<string> SystemOpener = ExamStart.Host.Opener;
        private readonly bool standAlone;
        protected readonly string Dir = Path.Combine(Path.GetTempPath(), "examstart-" + Guid.NewGuid().ToString("N"));
        protected ExamStart.Host Program;
        protected Form Wizard;
        protected TeacherHost Host { get { return (TeacherHost)Program; } }

        protected ProgramTest(bool standAlone = false)
        {
            this.standAlone = standAlone;
            Start();
        }

        protected void Start()
        {
            Program = Gui.Get<ExamStart.Host>(() => standAlone ? (ExamStart.Host)new EditorHost(Dir) : new TeacherHost(Dir, 0));
            Wizard = standAlone ? (Form)((EditorHost)Program).Wizard : ((TeacherHost)Program).Wizard;
            Gui.Do(() => Wizard.Show());
        }

        /// <summary>Closes the program (its window goes, the server's store is saved).</summary>
        protected void Stop()
        {
            Gui.Do(() => { Wizard.Dispose(); Program.Dispose(); });
        }

        public virtual void Dispose()
        {
            ExamStart.Host.Ask = null;
            ExamStart.Host.Opener = SystemOpener;
            Stop();
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
