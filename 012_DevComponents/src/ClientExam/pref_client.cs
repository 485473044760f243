/*
 * Dialog that shows one question in a QuestionAndAnswerControl, either as a read-only preview or
 * with a dropdown for marking its answer. The constructor loads the question into the display and
 * then, depending on the mode, sets the buttons, the title and the mark choices. Accept parses the
 * chosen mark into newMark and sets DialogResult.Yes, so callers should read newMark only after
 * that result. Closing the form shuts the display control down.
 */
using System; 
using System.ComponentModel; 
using System.Drawing; 
using System.Windows.Forms; 
using examdata.client.examProperties; 
using examlib; 

namespace ClientExam
{
	/// <summary>
	/// previews a question or lets the answer to it be marked
	/// </summary>
	public class QuestionPreviewAndMark : Form
	{

		/// <summary>
		/// Mark picked by the user. In Mark mode it starts as the answer's current mark, and it is
		/// replaced only when Accept parses a number.
		/// </summary>
		public int newMark;
		#region windows form designer
		private System.ComponentModel.IContainer components;
	private DevComponents.DotNetBar.ButtonX btnAccept;
	private DevComponents.DotNetBar.ButtonX btnReject;
	private System.Windows.Forms.Panel panel1;
	private DevComponents.DotNetBar.Controls.ComboBoxEx markBox;
	private QuestionAndAnswerControl questionDisplay1;

		/// <summary>
		/// clean up any resources being used
		/// </summary>
	protected override void Dispose(bool disposing)
	{
		if (disposing && (components != null)) {
			components.Dispose();
		}
		base.Dispose(disposing);
	}

		#region Windows Form Designer generated code

		private void InitializeComponent()
	{
		this.btnAccept = new DevComponents.DotNetBar.ButtonX();
		this.btnReject = new DevComponents.DotNetBar.ButtonX();
		this.panel1 = new System.Windows.Forms.Panel();
		this.markBox = new DevComponents.DotNetBar.Controls.ComboBoxEx();
		this.questionDisplay1 = new QuestionAndAnswerControl(false);
		this.panel1.SuspendLayout();
		this.SuspendLayout();
		// 
		// btnAccept
		// 
		this.btnAccept.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
		this.btnAccept.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
		this.btnAccept.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
		this.btnAccept.Location = new System.Drawing.Point(565, 3);
		this.btnAccept.Name = "btnAccept";
		this.btnAccept.Size = new System.Drawing.Size(75, 23);
		this.btnAccept.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		this.btnAccept.TabIndex = 1;
		this.btnAccept.Text = "Accept";
		this.btnAccept.Click += new System.EventHandler(this.btnAccept_Click);
		// 
		// btnReject
		// 
		this.btnReject.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
		this.btnReject.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left)));
		this.btnReject.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
		this.btnReject.DialogResult = System.Windows.Forms.DialogResult.Cancel;
		this.btnReject.Location = new System.Drawing.Point(3, 3);
		this.btnReject.Name = "btnReject";
		this.btnReject.Size = new System.Drawing.Size(75, 23);
		this.btnReject.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		this.btnReject.TabIndex = 2;
		this.btnReject.Text = "Cancel";
		this.btnReject.Click += new System.EventHandler(this.btnReject_Click);
		// 
		// panel1
		// 
		this.panel1.Controls.Add(this.markBox);
		this.panel1.Controls.Add(this.btnAccept);
		this.panel1.Controls.Add(this.btnReject);
		this.panel1.Dock = System.Windows.Forms.DockStyle.Bottom;
		this.panel1.Location = new System.Drawing.Point(0, 571);
		this.panel1.Name = "panel1";
		this.panel1.Size = new System.Drawing.Size(643, 31);
		this.panel1.TabIndex = 4;
		// 
		// markBox
		// 
		this.markBox.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
		this.markBox.DisplayMember = "Text";
		this.markBox.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed;
		this.markBox.FormattingEnabled = true;
		this.markBox.ItemHeight = 14;
		this.markBox.Location = new System.Drawing.Point(485, 6);
		this.markBox.Name = "markBox";
		this.markBox.Size = new System.Drawing.Size(74, 20);
		this.markBox.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
		this.markBox.TabIndex = 3;
		// 
		// questionDisplay1
		// 
		this.questionDisplay1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
		this.questionDisplay1.BackColor = System.Drawing.Color.White;
		this.questionDisplay1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
		this.questionDisplay1.Dock = System.Windows.Forms.DockStyle.Fill;
		this.questionDisplay1.Location = new System.Drawing.Point(0, 0);
		this.questionDisplay1.Name = "questionDisplay1";
		this.questionDisplay1.QuestionToDisplay = null;
		this.questionDisplay1.Size = new System.Drawing.Size(643, 571);
		this.questionDisplay1.TabIndex = 25;
		// 
		// QuestionPreviewAndMark
		// 
		this.AcceptButton = this.btnAccept;
		this.AutoScaleDimensions = new System.Drawing.SizeF(6.0F, 13.0F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
		this.CancelButton = this.btnReject;
		this.ClientSize = new System.Drawing.Size(643, 602);
		this.Controls.Add(this.questionDisplay1);
		this.Controls.Add(this.panel1);
		this.MinimumSize = new System.Drawing.Size(499, 522);
		this.Name = "QuestionPreviewAndMark";
		this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
		this.Text = "QuestionShower";
		this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.QuestionShower_FormClosed);
		this.panel1.ResumeLayout(false);
		this.ResumeLayout(false);
	}

		#endregion
		#endregion

		/// <summary>
		/// previews a question or shows its answer for marking
		/// </summary>
		/// <param name="quest">the question</param>
		/// <param name="displayType">whether to preview or mark</param>
	public QuestionPreviewAndMark(Question quest, Type displayType)
		{
			questionDisplay1 = new QuestionAndAnswerControl(false);
			InitializeComponent();
			this.DoubleBuffered = true;

			Icon = ClientExam.Properties.Resources.taltetraIcon;

			btnAccept.Text = ClientShell.getLanguagePhrase("Accept");
			btnReject.Text = ClientShell.getLanguagePhrase("Cancel");

			questionDisplay1.QuestionToDisplay = quest;

			questionDisplay1.Visible = true;

			switch (displayType)
			{
				case Type.preview:
					Text = "Taltetra - " + ClientShell.getLanguagePhrase("Preview");
					this.AcceptButton = null;
					this.CancelButton = btnAccept;
					btnAccept.Text = ClientShell.getLanguagePhrase("Close");
					btnReject.Visible = false;
					markBox.Visible = false;
					break;
				case Type.Mark:
				{
					Text = "Taltetra - " + ClientShell.getLanguagePhrase("Review / Mark");
					newMark = quest.answerDetail.mark();
					int maxMarks = quest.answerDetail.maxMarks();

					// Raising the count by one includes zero: a maxMarks of 3 fills the list with
					// 0, 1, 2 and 3, four entries. A maximum below 1 leaves the list empty.
					if (maxMarks < 1)
					{
						markBox.MaxDropDownItems = 1;
						markBox.Items.Clear();
					}
					else
					{
						maxMarks = maxMarks + 1;
						markBox.MaxDropDownItems = maxMarks;
						markBox.Items.Clear();
						for (int i = 0; i < maxMarks; i++)
						{
							markBox.Items.Add(string.Concat(i));
						}

					}

					// A mark of -1 or less leaves the box blank, so Accept will ask for a mark to
					// be entered.
					if (newMark > -1)
					{
						markBox.Text = string.Concat(newMark);
					}

					questionDisplay1.lockDisplayForMarking(true);

					this.btnAccept.Text = ClientShell.getLanguagePhrase("Accept");
					btnReject.Visible = true;
					markBox.Visible = true;
				}
					break;
			}
		}



	private void btnAccept_Click(object sender, EventArgs e)
	{
		// In preview there is no mark to take: Close, the form's CancelButton, only closes.
		if (!markBox.Visible) return;
		int val = 0;
		// Empty or non-numeric text keeps the dialog open with a prompt. A number sets newMark and
		// the Yes result, which closes the modal dialog.
		if (Int32.TryParse(markBox.Text, out val))
		{
			newMark = val;
			DialogResult = DialogResult.Yes;
		}
		else
		{
			DevComponents.DotNetBar.MessageBoxEx.Show(ClientShell.getLanguagePhrase("Please enter a mark for this answer to continue."), ClientShell.getLanguagePhrase("Enter An Exam Score"));
		}
	}
	/// <summary>
	/// Chooses the constructor's mode: preview hides the mark box and Cancel, while Mark shows
	/// both.
	/// </summary>
	public enum Type
	{
		preview,
		Mark
	}
	private void btnReject_Click(object sender, EventArgs e)
	{

	}

	private void QuestionShower_FormClosed(object sender, FormClosedEventArgs e)
	{
		questionDisplay1.ControlShutDown();
	}
	}
}
