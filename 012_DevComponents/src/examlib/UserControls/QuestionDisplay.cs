/*
 * Renders a question's text in a centred panel, with an optional preview picture and an
 * attachments button that toggles a file list. Setting QuestionToDisplay hides the file list and
 * calls Display, which moves to the UI thread and then reads the attachment list on a thread-pool
 * thread. DisplayAttach then moves back to the UI thread to lay out the panel. Layout measures the
 * text against the control width, reserves room for the button, adds the picture below, and
 * centres the panel. The resize handler re-centres the panel and switches auto-scrolling, and a
 * custom paint handler draws the text as a filled, outlined path.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Threading;
using System.Windows.Forms;
using ClientExam.Properties;
using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using examlib.Usercontrols;
using examlib.UserControls.QuestionUI;

namespace examlib.UserControls
{
	/// <summary>
	/// Public Control that is used to render Question information.
	/// It is initialized with a session for purposes of an exam.
	/// </summary>
	public class QuestionDisplay : UserControl
	{
		/// <summary>
		/// Scroll bar sizes from system settings, read once when the control is built.
		/// </summary>
		private readonly int VScrollSize;
		private readonly int HScrollSize;
		private Question _questionToDisplay;
		/// <summary>
		/// True while the file list is shown by the attachments button; the next click hides it
		/// again.
		/// </summary>
		protected bool btnFileChecked;
		private System.ComponentModel.IContainer components = null;

		/// <summary>
		/// Constructor
		/// </summary>
		public QuestionDisplay()
		{
			VScrollSize = SystemInformation.VerticalScrollBarWidth;
			HScrollSize = SystemInformation.HorizontalScrollBarHeight;

			InitializeComponent();

			// Reading Handle creates the window handle now, so InvokeRequired and BeginInvoke in
			// Display work even when it is called from a worker thread before the control is
			// shown.
			var _ = Handle;
			this.btnFile.Text = ClientExam.ClientShell.getLanguagePhrase("View Attachments");
			this.QuestionTextLabel.Font = new Font(Theme.QuestionFontName, Theme.QuestionFontSize, FontStyle.Bold, GraphicsUnit.Pixel, ((byte)(0)));
			this.QuestionTextLabel.Text = ClientExam.ClientShell.getLanguagePhrase("Question Text");
			this.BackColor = examdata.Theme.BackColour;
			questionPanel.BackColor = examdata.Theme.BackColour;
			this.QuestionTextLabel.Paint += new PaintEventHandler(this.QuestionTextLabel_Paint);
			this.btnFile.MouseUp += new MouseEventHandler(btnFile_MouseUp);
		}

		public virtual void QuestionTextLabel_Paint(object sender, PaintEventArgs e)
		{
			e.Graphics.SetClip(new RectangleF(0f, 0f, (float)QuestionTextLabel.Width, (float)QuestionTextLabel.Height));

			// The text is drawn into a bitmap sized to the label less its margins, then copied to
			// the screen at the origin.
			using (Bitmap imgBuffer = new Bitmap(QuestionTextLabel.Width - QuestionTextLabel.Margin.Horizontal, QuestionTextLabel.Height - QuestionTextLabel.Margin.Vertical, e.Graphics))
			using (Graphics g = Graphics.FromImage(imgBuffer))
			{
				string s = this.QuestionTextLabel.Text;
				RectangleF rect = new RectangleF(0f, 0f, (float)(QuestionTextLabel.Width - QuestionTextLabel.Margin.Horizontal), (float)QuestionTextLabel.Height);
				Font font = this.QuestionTextLabel.Font;
				StringFormat format = StringFormat.GenericTypographic;
				float dpi = g.DpiY;

				using (GraphicsPath path = GetStringPath(s, dpi, rect, font, format))
				{
					g.SmoothingMode = SmoothingMode.AntiAlias;

					using (Brush fill = new SolidBrush(Theme.ForeColour))
					{
						// Fills the glyphs with the theme fore colour, then draws a black outline
						// around them.
						g.FillPath(fill, path);
						g.DrawPath(Pens.Black, path);
					}
				}
				e.Graphics.DrawImage(imgBuffer, 0, 0);
			}
		}


		private GraphicsPath GetStringPath(string s, float dpi, RectangleF rect, Font font, StringFormat format)
		{
			GraphicsPath path = new GraphicsPath();

			// Convert font size into appropriate coordinates
			float emSize = dpi * font.SizeInPoints / 73f;
			// The font size is scaled by dpi / 73; for example, 12 points at 96 dpi gives an em
			// size of about 15.78. A space is appended to the text.
			path.AddString(String.Format("{0} ", s), font.FontFamily, (int)font.Style, emSize, rect, format);
			return path;
		}

		/// <summary>
		/// Sets the internal question reference, and updates the current question display.
		/// </summary>
		public Question QuestionToDisplay
		{
			get
			{
				return this._questionToDisplay;
			}
			set
			{
				// Null is ignored, so the last question stays shown.
				if (value != null)
				{
					hideFileControl();
					this._questionToDisplay = value;
					Display();
				}
			}
		}

		/// <summary>
		/// Toggles the visual display of attached files.
		/// </summary>
		protected virtual void btnFile_MouseUp(object sender, MouseEventArgs e)
		{
			// The first click fills the file list and shows it in front; the next click clears and
			// hides it. Either way the list is repositioned afterwards.
			if (!btnFileChecked)
			{
				fileDisplay.setFiles(QuestionToDisplay);
				fileDisplay.Visible = true;

				btnFileChecked = true;
				fileDisplay.BringToFront();
			}
			else
			{
				fileDisplay.setFiles(null);
				hideFileControl();
			}
			displayTextAnd(fileDisplay, true);
		}

		protected void hideFileControl()
		{
			fileDisplay.Visible = false;
			btnFileChecked = false;
			//hides file explorer panel from view.
		}

		//pass in the control to place with the help of the text...
		protected void displayTextAnd(Control fileControl, bool btnFileVisible)
		{
			// The list is set to its maximum size and placed 8 pixels left of the button at the
			// top; the question panel grows to the list height plus 16 if it is shorter, and the
			// control is resized to the panel when the list is visible.
			fileControl.Size = fileControl.MaximumSize;
			fileControl.Location = new Point(questionPanel.Left + (btnFile.Left - 8 - fileControl.Width), 8);
			
			if (questionPanel.Height < fileControl.Height)
			{
				questionPanel.Height = fileControl.Height + 16;
				if (fileControl.Visible)
					this.Height = questionPanel.Bottom;
				this.QuestionDisplay_Resize(null, null);
			}
		}

		/// <summary>
		/// Width reserved on the right: the button width plus 16 when the button is shown,
		/// otherwise 8; the designer button width of 77 gives 93.
		/// </summary>
		internal int getButtonWidth(bool btnFileVisible)
		{
			int rightWidth = 0;

			if (btnFileVisible)
			{
				rightWidth = btnFile.Width;
				rightWidth += 8;
			}
			rightWidth += 8;

			return rightWidth;
		}

		/// <summary>
		/// Displays the current question. May be run from any thread context.
		/// </summary>
		public virtual void Display()
		{

			// Off the UI thread the call is re-posted to it and returns at once.
			if (this.InvokeRequired)
			{
				this.BeginInvoke(new CustomUserControl.InvokeDelegate(Display));
				return;
			}
			if (QuestionToDisplay != null)
			{
				// The attachment list is read on the thread pool, and DisplayAttach brings the
				// result back to the UI thread.
				ThreadPool.QueueUserWorkItem(getAttachlistThreaded, null);
			}
			else
			{
				QuestionTextLabel.Text = String.Empty;
			}
		}

		private Size calcQuestSizeBasedOnWidthWithTxt(int MaxWidth, string text, bool btnFileVisible)
		{
			using (Graphics g = QuestionTextLabel.CreateGraphics())
			{
				// Available text width is the given width less one, less the button slot and any
				// visible vertical scroll bar; for example, 488 with the button shown and no
				// scroll bar leaves 488 - 1 - 93 = 394.
				int textWidth = MaxWidth - 1 - getButtonWidth(btnFileVisible);
				int scrollWidth;
				if (!questionPanel.VerticalScroll.Visible) scrollWidth = 0;
				else scrollWidth = SystemInformation.VerticalScrollBarWidth;
				textWidth = textWidth - scrollWidth;

				// Height is measured with a cap of 1080, then the label margins are added before
				// rounding up.
				SizeF res = DrawingUtils.MeasureDisplayStringWidth(g, text, QuestionTextLabel.Font, textWidth, 1080);
				//label dimensions

				res.Height += QuestionTextLabel.Margin.Vertical;
				res.Width += QuestionTextLabel.Margin.Horizontal;
				Size ret = Size.Ceiling(res);
				return ret;
			}
		}

		/// <summary>
		/// Threaded reference that is initialized by display. 
		/// Retrieves the attachments list from the question, and displays images.
		/// </summary>
		internal void getAttachlistThreaded(object obImageDisplayed)
		{
			// This check can race with disposal, so QuestionToDisplay is captured once here and
			// the work is skipped when it has been cleared before this runs.
			if (this.IsDisposed) return;
			Question question = QuestionToDisplay;
			if (question == null) return;
			List<AttachmentItem> lstAttachment = question.questionDetail.getAttachmentlist();
			DisplayAttach(lstAttachment);
		}

		/// <summary>
		/// This method Displays the image attached to the question
		/// </summary>
		protected delegate void delDisplayAttach(List<AttachmentItem> listAttach);

		protected virtual void DisplayAttach(List<examdata.client.examProperties.AttachmentItem> listAttach)
		{
			if (this.InvokeRequired)
			{
				// Re-posts itself to the UI thread with the same list.
				delDisplayAttach del = DisplayAttach;
				this.BeginInvoke(del, new object[] { listAttach });
			}
			else if (!this.IsDisposed)
			{

				bool displayBtn = false;
				bool displayPic = false;
				bool displayPicHit = false;

				foreach (AttachmentItem item in listAttach)
				{
					switch (item.AttachType)
					{
						case AttachmentType.FILE: //a file, offered through the attachments button.
							displayBtn = true;
							break;
						case AttachmentType.IMAGE://an image, shown as a preview beside the text.
							// Only a single preview picture is shown. A second image hides
							// the picture, shows the attachment button instead, and stays in that
							// state for the rest of the loop.
							if (displayPic || displayPicHit)
							{
								displayBtn = true;
								displayPic = false;
								displayPicHit = true;
								imageBox.Image = null;
							}
							else
							{
								displayPic = true;
								imageBox.Image = item.getImageObject();
							}
							break;
						default:
							break;
					}
				}
				// Width is 8 + text width + button slot, and height is 8 + the taller of text and
				// button. For example, text of 300 by 50 with the button shown gives width 401 and
				// height 89, then 409 by 97 after padding.
				int questionPanelWidth = getButtonWidth(displayBtn);
				int fullQuestionpanelHeight = 0;
				int fullQuestionpanelWidth = 0;

				//Checking size of question
				Size res = calcQuestSizeBasedOnWidthWithTxt(this.ClientRectangle.Width, QuestionToDisplay.questionDetail.text, displayBtn);
				fullQuestionpanelWidth = 8 + res.Width + questionPanelWidth;

				fullQuestionpanelHeight = 8 + (res.Height <= btnFile.Height ? btnFile.Height : res.Height);

				// A picture goes below the text, adding its height plus 8, and widens the panel to
				// 8 + its width when it is wider.
				if (displayPic)
				{
					if (fullQuestionpanelWidth < imageBox.Width)
						fullQuestionpanelWidth = 8 + imageBox.Width;
					fullQuestionpanelHeight = fullQuestionpanelHeight + imageBox.Height + 8;
				}

				//padding
				fullQuestionpanelWidth += 8;
				fullQuestionpanelHeight += 8;

				questionPanel.Size = new Size(fullQuestionpanelWidth, fullQuestionpanelHeight);
				// The panel is centred horizontally at the top of the control.
				questionPanel.Location = new Point((this.ClientRectangle.Width / 2) - (fullQuestionpanelWidth / 2), 0);

				// setDivide subscribers are told only after the panel has its new size.
				if (setDivide != null)
					setDivide(new object(), System.EventArgs.Empty);

				pnlQuestionTxt.Size = res;
				QuestionTextLabel.Text = QuestionToDisplay.questionDetail.text;
				QuestionTextLabel.Invalidate();

					int newPos = 8;
					if (displayBtn)
					{
						// The button sits at the right edge of the panel, in the slot from
						// getButtonWidth.
						btnFile.Location = new Point(fullQuestionpanelWidth - questionPanelWidth, newPos);
						newPos += btnFile.Size.Height + 8;
					}
					else
					{
						// Without a file attachment the toggle state is reset.
						btnFileChecked = false;
					}

				pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
				// The text panel is centred in the area left of the button slot.
				pnlQuestionTxt.Location = new Point(8 + ((fullQuestionpanelWidth - questionPanelWidth) - 8)/2 - pnlQuestionTxt.Width/2 , 8);

					if (displayPic)
					{
						// The picture starts 8 pixels below whichever is lower, the text or the
						// button.
						int picPos = pnlQuestionTxt.Bottom;
						if (displayBtn && picPos < btnFile.Bottom)
							picPos = btnFile.Bottom;
						imageBox.Location = new Point(0, picPos + 8);
						// From here on, displayPicHit is reused as the flag that makes the picture
						// visible.
						displayPicHit = true;
					}
					else
					{

						// With no picture the text panel also anchors to the bottom, so it
						// stretches with the question panel.
						pnlQuestionTxt.Anchor |= AnchorStyles.Bottom;
						displayPicHit = false;
					}


					if (displayBtn)
					{
						btnFile.Visible = true;
					}
					else
					{
						btnFile.Visible = false;
					}

					if (displayPicHit)
					{
						imageBox.Visible = true;
					}
					else
					{
						imageBox.Visible = false;
					}
				}

		}

		public event EventHandler setDivide;
		/// <summary>
		/// disposes of control
		/// </summary>
		public void ControlShutDown()
		{
			// Releases the file list, drops the question and text panel references, disposes each
			// child and destroys the window handle.
			this.fileDisplay.ControlShutDown();
			this._questionToDisplay = null;
			QuestionTextLabel = null;

			// Children are copied out first because disposing a child removes it from Controls,
			// which would disturb a loop over the live collection.
			Control[] items = new Control[this.Controls.Count];
			this.Controls.CopyTo(items, 0);
			foreach (Control item in items)
			{
				item.Dispose();
			}
			this.Controls.Clear();
			this.DestroyHandle();
		}

		#region Component Designer generated code

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
				if (components != null)
					components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.QuestionTextLabel = new System.Windows.Forms.Panel();
            this.imageBox = new System.Windows.Forms.PictureBox();
            this.questionPanel = new DevComponents.DotNetBar.PanelEx();
            this.pnlQuestionTxt = new DevComponents.DotNetBar.PanelEx();
            this.btnFile = new DevComponents.DotNetBar.ButtonX();
            this.fileDisplay = new examlib.UserControls.QuestionUI.FileControl();
            ((System.ComponentModel.ISupportInitialize)(this.imageBox)).BeginInit();
            this.questionPanel.SuspendLayout();
            this.pnlQuestionTxt.SuspendLayout();
            this.SuspendLayout();
            // 
            // QuestionTextLabel
            // 
            this.QuestionTextLabel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.QuestionTextLabel.Location = new System.Drawing.Point(0, 0);
            this.QuestionTextLabel.MinimumSize = new System.Drawing.Size(10, 10);
            this.QuestionTextLabel.Name = "QuestionTextLabel";
            this.QuestionTextLabel.Size = new System.Drawing.Size(200, 100);
            this.QuestionTextLabel.TabIndex = 1;
            this.QuestionTextLabel.Text = "Question Text";
            // 
            // imageBox
            // 
            this.imageBox.Location = new System.Drawing.Point(0, 0);
            this.imageBox.Name = "imageBox";
            this.imageBox.Size = new System.Drawing.Size(445, 131);
            this.imageBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.imageBox.TabIndex = 16;
            this.imageBox.TabStop = false;
            this.imageBox.Visible = false;
            // 
            // questionPanel
            // 
            this.questionPanel.Controls.Add(this.pnlQuestionTxt);
            this.questionPanel.Controls.Add(this.btnFile);
            this.questionPanel.Controls.Add(this.imageBox);
            this.questionPanel.Location = new System.Drawing.Point(0, 0);
            this.questionPanel.Name = "questionPanel";
            this.questionPanel.Size = new System.Drawing.Size(488, 224);
            this.questionPanel.TabIndex = 16;
            // 
            // pnlQuestionTxt
            // 
            this.pnlQuestionTxt.Controls.Add(this.QuestionTextLabel);
            this.pnlQuestionTxt.Location = new System.Drawing.Point(72, 55);
            this.pnlQuestionTxt.Name = "pnlQuestionTxt";
            this.pnlQuestionTxt.Size = new System.Drawing.Size(200, 100);
            this.pnlQuestionTxt.TabIndex = 21;
            this.pnlQuestionTxt.Text = "panelEx1";
            // 
            // btnFile
            // 
            this.btnFile.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
            this.btnFile.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnFile.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.btnFile.Image = global::ClientExam.Properties.Resources.attachment;
            this.btnFile.ImageFixedSize = new System.Drawing.Size(32, 32);
            this.btnFile.ImagePosition = DevComponents.DotNetBar.eImagePosition.Top;
            this.btnFile.Location = new System.Drawing.Point(385, 118);
            this.btnFile.Name = "btnFile";
            this.btnFile.ShowSubItems = false;
            this.btnFile.Size = new System.Drawing.Size(77, 81);
            this.btnFile.TabIndex = 15;
            this.btnFile.Text = "View Attachment(s)";
            // 
            // fileDisplay
            // 
            this.fileDisplay.Location = new System.Drawing.Point(154, 94);
            this.fileDisplay.MinimumSize = new System.Drawing.Size(200, 50);
            this.fileDisplay.Name = "fileDisplay";
            this.fileDisplay.Size = new System.Drawing.Size(243, 50);
            this.fileDisplay.TabIndex = 20;
            this.fileDisplay.Visible = false;
            // 
            // QuestionDisplay
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.questionPanel);
            this.Controls.Add(this.fileDisplay);
            this.Name = "QuestionDisplay";
            this.Size = new System.Drawing.Size(488, 430);
            this.Resize += new System.EventHandler(this.QuestionDisplay_Resize);
            ((System.ComponentModel.ISupportInitialize)(this.imageBox)).EndInit();
            this.questionPanel.ResumeLayout(false);
            this.questionPanel.PerformLayout();
            this.pnlQuestionTxt.ResumeLayout(false);
            this.ResumeLayout(false);

		}
		#endregion

		internal DevComponents.DotNetBar.ButtonX btnFile;
		protected System.Windows.Forms.Panel QuestionTextLabel;
		public DevComponents.DotNetBar.PanelEx questionPanel;
		internal System.Windows.Forms.PictureBox imageBox;
		/// <summary>
		/// File list shown and hidden by the attachments button and placed by displayTextAnd.
		/// </summary>
		protected examlib.UserControls.QuestionUI.FileControl fileDisplay;
		protected DevComponents.DotNetBar.PanelEx pnlQuestionTxt;

		#endregion


		/// <summary>
		/// This method ensures that the control is scrolled within its bounds properly.
		/// </summary>
		private void QuestionDisplay_Resize(object sender, EventArgs e)
		{
			//Fix Auto Scrolling

			if (this.ClientRectangle.Width > questionPanel.Width)
				questionPanel.Location = new Point((this.ClientRectangle.Width / 2) - (questionPanel.Width / 2),
					questionPanel.Location.Y);
			else
				questionPanel.Location = new Point((this.DisplayRectangle.Location.X) + 8, questionPanel.Location.Y);

			// Auto-scroll is turned off only when the panel fits inside the client area in both
			// width and height.
			if (this.ClientRectangle.Width > questionPanel.Width && this.ClientRectangle.Height > questionPanel.Height)
				this.AutoScroll = false;
			else
				this.AutoScroll = true;

			//Reposition File Panel
			if (fileDisplay.Visible)
			{
				// A visible file list is kept 8 pixels left of the attachments button after the
				// panel moves.
				fileDisplay.Location = new Point(questionPanel.Left + (btnFile.Left - 8 - fileDisplay.Width), 8);
			}
		}


	}
}
