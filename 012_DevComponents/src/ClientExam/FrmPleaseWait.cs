using System;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam
{
    /// <summary>
    /// A small borderless notice shown over the wizard while the exam store loads.
    /// </summary>
    public class FrmPleaseWait : Form
    {
        private Label lblWait;

        public FrmPleaseWait()
        {
            this.lblWait = new Label();
            this.lblWait.Dock = DockStyle.Fill;
            this.lblWait.TextAlign = ContentAlignment.MiddleCenter;
            this.lblWait.Font = new Font("Microsoft Sans Serif", 12F);
            this.lblWait.Text = ClientShell.getLanguagePhrase("Please Wait") + "...";
            this.Controls.Add(this.lblWait);
            this.FormBorderStyle = FormBorderStyle.None;
            this.StartPosition = FormStartPosition.Manual;
            this.ShowInTaskbar = false;
            this.BackColor = Color.White;
            this.Size = new Size(300, 100);
            this.Name = "FrmPleaseWait";
        }
    }
}
