/*
 * Shows a question's text, at most one inline image and an attachments button, all inside a panel
 * centred in this control. Setting QuestionToDisplay hides the file list and calls Display.
 * Display queues getAttachlistThreaded on the thread pool to read the attachment list. That method
 * hands the list to DisplayAttach, which moves back to the UI thread with BeginInvoke and lays
 * everything out. The question text is painted as a filled, outlined glyph path. The attachments
 * button toggles the file list, and resizing re-centres the panel and switches AutoScroll on or
 * off.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.IO;
using examlib.Usercontrols;
using examdata.client.examProperties;
using examdata;
using System.Threading;
using System.Collections.Generic;

namespace examlib.UserControls
{
	public class QuestionDisplay : UserControl
	{
		/// <summary>
		/// Required designer variable.
		/// </summary>
        private System.ComponentModel.IContainer components = null;
		
		#region variable
		private readonly int VScrollSize = SystemInformation.VerticalScrollBarWidth;
		private readonly int HScrollSize = SystemInformation.HorizontalScrollBarHeight; 
		private Question _questionToDisplay = null;
		/// <summary>
		/// True while the file list is shown. It is cleared by hideFileControl and whenever the
		/// attachments button is not needed.
		/// </summary>
		protected bool btnFileChecked = false;
		#endregion

		internal DevComponents.DotNetBar.ButtonX btnFile;

		protected System.Windows.Forms.Panel	QuestionTextLabel;
        public DevComponents.DotNetBar.PanelEx questionPanel;
        internal System.Windows.Forms.PictureBox imageBox;
        protected examlib.UserControls.QuestionUI.FileControl fileDisplay;
        protected DevComponents.DotNetBar.PanelEx pnlQuestionTxt;


		public QuestionDisplay()
		{
			InitializeComponent();

			// Reading Handle forces the window handle to be created, so InvokeRequired and
			// BeginInvoke work before the control is first shown.
			IntPtr stupidPtr = Handle;

            btnFile.Text = ClientExam.ClientShell.getLanguagePhrase("View Attachments");
            // The font size is given in pixels rather than points.
            QuestionTextLabel.Font = new Font(Theme.QuestionFontName, Theme.QuestionFontSize, FontStyle.Bold, GraphicsUnit.Pixel, 0);
			QuestionTextLabel.Text = ClientExam.ClientShell.getLanguagePhrase("Question Text");
			BackColor = Theme.BackColour;
			questionPanel.BackColor = Theme.BackColour;

            QuestionTextLabel.Paint += new PaintEventHandler(QuestionTextLabel_Paint);

            btnFile.MouseUp += new MouseEventHandler(btnFile_MouseUp);
        }

        public virtual void QuestionTextLabel_Paint(object sender, PaintEventArgs e)
        {
            // The text is drawn into an off-screen bitmap the size of the label minus its margins,
            // and the bitmap is then copied to the label at its origin.
            e.Graphics.SetClip(new RectangleF(0, 0, QuestionTextLabel.Width, QuestionTextLabel.Height));
            using (Bitmap textImg = new Bitmap(QuestionTextLabel.Width - QuestionTextLabel.Margin.Horizontal, QuestionTextLabel.Height - QuestionTextLabel.Margin.Vertical, e.Graphics))
            {
                using (Graphics textGraphics = Graphics.FromImage(textImg))
                {
                    string s = QuestionTextLabel.Text;
                    RectangleF rect = new RectangleF(0, 0, QuestionTextLabel.Width - QuestionTextLabel.Margin.Horizontal, QuestionTextLabel.Height);
                    Font font = QuestionTextLabel.Font;
                    StringFormat format = StringFormat.GenericTypographic;

                    //Calculate the text size in pixels.
                    float dpi = textGraphics.DpiY;
                    using (GraphicsPath path = GetStringPath(s, dpi, rect, font, format))
                    {
                        textGraphics.SmoothingMode = SmoothingMode.AntiAlias;
                        // Here we set the text area fill with 
                        // the color below.
                        using (Brush brush = new SolidBrush(Theme.ForeColour))
                        {
                            // The glyph path is filled with the theme fore colour and then
                            // outlined in black.
                            textGraphics.FillPath(brush, path);
                            textGraphics.DrawPath(Pens.Black, path);
                        }
                    }
                }
                e.Graphics.DrawImage(textImg, 0, 0);
            }
        }
        
        private GraphicsPath GetStringPath(string s, float dpi, RectangleF rect, Font font, StringFormat format)
        {
            GraphicsPath path = new GraphicsPath();
            // Convert font size into appropriate coordinates
            float emSize = dpi * font.SizeInPoints / 73;

            // A trailing space is appended to the text before it becomes a path.
            path.AddString(
                string.Format("{0} ", s),   // text to draw
                font.FontFamily,            // or any other font family
                (int)font.Style,            // font style (bold, italic, etc.)
                emSize,                     // em size
                rect,                       // location where to draw text
                format);                    // set options here (e.g.center alignment)

            return path;
        }

		#region properties
		public Question QuestionToDisplay
		{
			get
			{
				return _questionToDisplay;
			}
			set
			{
				// Assigning null does nothing, so the previous question stays shown.
				if(value != null)
				{
					hideFileControl();
					_questionToDisplay = value;
					Display();
				}
			}
		}
		#endregion

        /// <summary>
        /// Raised by DisplayAttach after the question panel has been sized and positioned.
        /// </summary>
        public event EventHandler setDivide;

		#region events
        protected virtual void btnFile_MouseUp(object sender, MouseEventArgs e)
        {
            // The button toggles the list: the first click fills it from the current question and
            // brings it to the front, and the next click empties and hides it.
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
            displayTextAnd(this.fileDisplay, true);
        }
		#endregion

		#region methods

		public void ControlShutDown()
		{
			// The file control is shut down first, then the question reference is dropped, the
			// child controls are disposed and the handle is destroyed. The control cannot be
			// reused after this.
			fileDisplay.ControlShutDown();
			
			this._questionToDisplay = null;
			
			this.QuestionTextLabel = null;
			foreach(Control c in this.Controls)
				c.Dispose();
			this.Controls.Clear();
			this.DestroyHandle();
		}
		#endregion

		protected void hideFileControl()
		{
			this.fileDisplay.Visible = false;
			this.btnFileChecked = false;
		}

        protected void displayTextAnd(Control fileControl, bool btnFileVisible)
		{
            // The file control takes its maximum size and sits 8 px left of the attachments
            // button. For example, with a panel left of 0, a button left of 385 and a width of
            // 243, x = 385-8-243 = 134.
            fileControl.Size = fileControl.MaximumSize;
            
            fileControl.Location = new Point(questionPanel.Left + (btnFile.Left - 8 - fileControl.Width), 8);
            
			// The question panel only grows here, to the file control's height plus 16, and this
			// control's height follows it only while the file control is visible.
			if (questionPanel.Height < fileControl.Height)
			{
				questionPanel.Height = fileControl.Height + 16;
                if (fileControl.Visible)
                {
					Height = questionPanel.Bottom;
				}
				QuestionDisplay_Resize(null, null);
			}
		}

        /// <summary>
        /// The result is the horizontal space reserved beside the text. A visible 77 px button
        /// gives 77+8+8 = 93, and no button gives 8.
        /// </summary>
        internal int getButtonWidth(bool btnFileVisible)
		{
			int returnWidth = 0;
            if (btnFileVisible)
            {
                returnWidth = btnFile.Width;
                returnWidth += 8;
            }
			returnWidth += 8;
			return returnWidth;
		}
        
        public virtual void Display()
        {
            // Calls from other threads are re-posted to the UI thread.
            if (InvokeRequired)
            {
                BeginInvoke(new CustomUserControl.InvokeDelegate(Display));
                return;
            }

            if (QuestionToDisplay != null)
            {
                // The attachment list is read off the UI thread. With no question, the text is
                // just cleared.
                ThreadPool.QueueUserWorkItem(new WaitCallback(getAttachlistThreaded));
            }
            else
            {
                QuestionTextLabel.Text = string.Empty;
            }
        }
        private Size calcQuestSizeBasedOnWidthWithTxt(int MaxWidth, string text, bool btnFileVisible)
        {
            Size size;
            using (Graphics g = QuestionTextLabel.CreateGraphics())
            {
                // The width available to the text is MaxWidth minus 1, minus the button space,
                // minus a scrollbar width when the panel's vertical scrollbar shows.
                int width = MaxWidth - 1 - getButtonWidth(btnFileVisible) - (questionPanel.VerticalScroll.Visible ? SystemInformation.VerticalScrollBarWidth : 0);
                SizeF tempSize = DrawingUtils.MeasureDisplayStringWidth(g, text, QuestionTextLabel.Font, width, 1080);
                tempSize.Height = tempSize.Height + QuestionTextLabel.Margin.Vertical;
                tempSize.Width = tempSize.Width + QuestionTextLabel.Margin.Horizontal;

                size = Size.Ceiling(tempSize);
            }
            return size;
        }

        /// <summary>
        /// Second top up method for layout.
        /// </summary>
        internal void getAttachlistThreaded(object obImageDisplayed)
		{
            // This runs on a thread-pool thread and exits quietly if the control has been disposed
            // or no question is set.
            if (IsDisposed)
                return;
			
			Question question = QuestionToDisplay;
			if (question == null)
				return;
			List<AttachmentItem> listAttach = question.questionDetail.getAttachmentlist();


			
			DisplayAttach(listAttach);
		}
        protected delegate void delDisplayAttach(List<AttachmentItem> listAttach);
		/// <summary>
		/// third and last dispay update - this will happen cross system.
		/// </summary>
		/// <param name="listAttach"></param>
		protected virtual void DisplayAttach(List<AttachmentItem> listAttach)
		{
            // The list arrives from the pool thread, so it is re-posted to the UI thread before
            // any control is touched.
            if (InvokeRequired)
            {
                BeginInvoke(new delDisplayAttach(DisplayAttach), new object[] { listAttach });
                return;
            }

            if (!IsDisposed)
            {
                bool btnFileVisible = false;
                bool imageVisible = false;
                bool imagesFound = false;


                // The first image is shown inline. A second image hides the inline image and falls
                // back to the attachments button, and later images keep that state. For example,
                // Image, Image ends with imageVisible false and btnFileVisible true. Any File
                // attachment also shows the button.
                foreach (AttachmentItem temp in listAttach)
                {
                    switch (temp.AttachType)
                    {
                        case AttachmentType.Image:
                            if (imagesFound || imageVisible)
                            {
                                btnFileVisible = true;
                                imageVisible = false;
                                imagesFound = true;
                                imageBox.Image = null;
                            }
                            else
                            {
                                imageVisible = true;
                                imageBox.Image = temp.getImageObject();
                            }
                            break;
                        case AttachmentType.File:
                            btnFileVisible = true;
                            break;
                    }
                }


                int requiredHeight;
                int requiredWidth;

                int addWidth = getButtonWidth(btnFileVisible);

                Size tempQuestPanelSize = calcQuestSizeBasedOnWidthWithTxt(this.ClientRectangle.Width, QuestionToDisplay.questionDetail.text, btnFileVisible);

                // The required width is the measured text width plus the button space and an 8 px
                // left margin, and the height uses the taller of the text and the button.
                requiredWidth = 8 + tempQuestPanelSize.Width + addWidth;
                requiredHeight = 8 + (tempQuestPanelSize.Height > btnFile.Height ? tempQuestPanelSize.Height : btnFile.Height);


                if (imageVisible)
                {
                    // the width
                    if (requiredWidth < imageBox.Width)
                        requiredWidth = 8 + imageBox.Width;

                    requiredHeight += (imageBox.Height + 8);
                }
                // Right and bottom margins of 8 px are added.
                requiredWidth += 8;
                requiredHeight += 8;

                questionPanel.Size = new Size(requiredWidth, requiredHeight);

                // The panel is centred horizontally. The x value becomes negative when the panel
                // is wider than the client area, and QuestionDisplay_Resize pins it to the left in
                // that case.
                questionPanel.Location = new Point((ClientRectangle.Width / 2) - (requiredWidth / 2), 0);

                // call the method which will allow the question and the answer to be devided
                if (setDivide != null)
                    setDivide(new object(), EventArgs.Empty);

                pnlQuestionTxt.Size = tempQuestPanelSize;

                QuestionTextLabel.Text = QuestionToDisplay.questionDetail.text;
                QuestionTextLabel.Invalidate();

                int y = 8;

                if (btnFileVisible)
                {
                    // The button is placed at the right, in the space reserved by addWidth.
                    btnFile.Location = new Point(requiredWidth - addWidth, y);
                    y += btnFile.Size.Height + 8;
                }
                else
                    btnFileChecked = false;


                pnlQuestionTxt.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                // The text is centred within the width left over after the button space.
                pnlQuestionTxt.Location = new Point(8 + ((requiredWidth - addWidth - 8) / 2) - pnlQuestionTxt.Width / 2, 8);

                if (imageVisible)
                {
                    // The image goes 8 px below whichever is lower, the text or the visible
                    // button.
                    int imageY = pnlQuestionTxt.Bottom;
                    if (btnFileVisible && imageY < btnFile.Bottom)
                    {
                        imageY = btnFile.Bottom;
                    }
                    imageBox.Location = new Point(0, imageY + 8);
                    imageVisible = true;
                }
                else
                {
                    // With no image, the text panel is also anchored at the bottom, so it
                    // stretches with the question panel.
                    pnlQuestionTxt.Anchor = pnlQuestionTxt.Anchor | AnchorStyles.Bottom;
                    imageVisible = false;
                }

                btnFile.Visible = btnFileVisible ? true : false;
                imageBox.Visible = imageVisible ? true : false;
            }
        }
		
		private void QuestionDisplay_Resize(object sender, EventArgs e)
		{
			// When there is room, the panel is centred; otherwise it is pinned 8 px in from the
			// display area's left edge. AutoScroll turns on when the panel does not fit in either
			// direction.
			Rectangle r = ClientRectangle;

			// if the borders not marged by the clientrectangle resize the panel.
			if(r.Width > questionPanel.Width)
			{
				questionPanel.Location = new Point((ClientRectangle.Width/2)-(questionPanel.Width / 2), questionPanel.Location.Y);
			}
			else
			{
				questionPanel.Location = new Point(DisplayRectangle.Location.X + 8, questionPanel.Location.Y);
			}

			Rectangle panelBounds = ClientRectangle;
			if(panelBounds.Width <= questionPanel.Width || ClientRectangle.Height <= questionPanel.Height)
			{
				AutoScroll = true;
			}
			else
			{
				AutoScroll = false;
			}

			//  resize the file viewer
			if(this.fileDisplay.Visible)
                fileDisplay.Location = new Point(questionPanel.Left + (btnFile.Left - 8 - fileDisplay.Width), 8);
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
            this.btnFile.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right;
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

		#region dispose
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// Only the designer container is disposed here. The child controls are left to the
			// base Dispose.
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
		#endregion
    }
}
