using System;
using System.Drawing;
using System.Windows.Forms;
using System.ComponentModel;

namespace examlib
{
    /// <summary>
    /// Maximised form hosting one exam. While the exam is not locked, a user close is refused. The
    /// form closes through the control's closeHandler.
    /// </summary>
    public class WindowExamTaker : System.Windows.Forms.Form
    {
        private delegate void delStopExam();

        private ClientExam.ClientShell _clientShell;
        
        private System.ComponentModel.IContainer components;

        private ExamControl examControl1;

        public WindowExamTaker(examdata.client.examProperties.ExamDetail exam, ClientExam.ClientShell clientShell)
        {
            utils.Log.LogMessage("exam.client.examtaker", utils.LogLevel.UI, "Exam received id={0} name={1}", exam.GetID(), exam.Name);
            // A running thread's apartment can't be changed (Mono throws even when it already is STA).
            if (System.Threading.Thread.CurrentThread.GetApartmentState() != System.Threading.ApartmentState.STA)
                System.Threading.Thread.CurrentThread.SetApartmentState(System.Threading.ApartmentState.STA);

            _clientShell = clientShell;

            InitializeComponent();
            this.Text = "Taltetra - " + ClientExam.ClientShell.getLanguagePhrase("Exam Taker"); 
            this.Icon = ClientExam.Properties.Resources.taltetraIcon;

            try
            {
                this.examControl1 = new ExamControl(_clientShell);
                this.examControl1.closeHandler += new CancelEventHandler(examControl1_closeHandler);
                this.examControl1.CurrentExam = exam;
                this.examControl1.Location = new System.Drawing.Point(0, 2);
                this.examControl1.Name = "examControl1";
                this.examControl1.Size = new System.Drawing.Size(455, 530);
                this.examControl1.TabIndex = 0;
                this.examControl1.Text = "examControl1";               
                this.examControl1.Dock = DockStyle.Fill;
                Controls.Add(examControl1);
                // The form keeps a 10 px margin around the control's minimum. A 445x520 control
                // gives a 455x530 form.
                this.MinimumSize = new Size(this.examControl1.MinimumSize.Width + 10, this.examControl1.MinimumSize.Height + 10);

                this.WindowState = FormWindowState.Maximized;
                this.Show();
                utils.Log.LogMessage("exam.client.examtaker", utils.LogLevel.UI, "Exam shown");
            }
            catch (Exception ex)
            {
                utils.Log.LogMessage("Exam.client.examtaker", utils.LogLevel.Error, "Exception starting taker : {0}", ex.ToString());
                throw ex;
            }

            // The closing guard is attached only after the window has been shown without error.
            this.FormClosing += new FormClosingEventHandler(WindowExamTaker_FormClosing);
            this.FormClosed += new FormClosedEventHandler(WindowExamTaker_FormClosed);
        }

        private void WindowExamTaker_FormClosing(object sender, FormClosingEventArgs e)
        {
            utils.Log.LogMessage("exam.client.examtaker", utils.LogLevel.UI, "closing reason={0}", e.CloseReason.ToString());
            // Only a user close is refused. Closes for system shutdown or other reasons go through
            // even while the exam is unlocked.
            if (!examControl1.ExamLocked)
            {
                if (e.CloseReason == System.Windows.Forms.CloseReason.UserClosing)
                {
                    e.Cancel = true;
                }
            }
        }

        private void examControl1_closeHandler(object sender, CancelEventArgs e)
        {
            // exam has been closed - close form and exit
            this.FormClosing -= new FormClosingEventHandler(WindowExamTaker_FormClosing);
            // Close() from code also reports UserClosing, so the guard removed above would
            // otherwise cancel it.
            this.Close();
            this.Dispose();
        }

        private void WindowExamTaker_FormClosed(object sender, FormClosedEventArgs e)
        {
            // Shuts down the exam control once the form has closed.
            examControl1.close();
            examControl1.Dispose();
        }

        public void stopExam()
        {
            // Callable from any thread. Off the UI thread, the call is posted to the form and
            // returns before the exam stops.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new delStopExam(stopExam));
                return;
            }

            this.examControl1.stopExam();
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // WindowExamTaker
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(508, 569);
            this.DoubleBuffered = true;
            this.MinimumSize = new System.Drawing.Size(508, 569);
            this.Name = "WindowExamTaker";
            this.ShowIcon = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "WindowExamTaker";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.WindowExamTaker_FormClosed);
            this.ResumeLayout(false);

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }
    }
}
