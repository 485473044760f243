/*
 * A Windows Forms answer control for a picture question: the user draws over a background image
 * with a side palette, using a pen, an eraser or a flood fill. Palette events update three shared
 * pens and the draw mode, and are re-raised to outside listeners. Display binds the answer's
 * palette settings and creates the pens, then loads the background on a thread-pool thread. That
 * load hands the image back to the UI thread, which shows the answer's resultingImg and resizes
 * the control. Mouse handlers draw straight into that image. EditColourPicCtrl is a variant with
 * drawing disabled, used to set up the question.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Windows.Forms;
using utils;
using examlib.Usercontrols;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using ClientExam.GeneralUseControls;

namespace examlib.UserControls.ColorPicUI
{
	public partial class ColourPicCtrl:CustomUserControl
	{
		/// <summary>
		/// Signature used to re-post redrawPic2 from the worker thread onto the picture box's UI
		/// thread.
		/// </summary>
		private delegate void delredrawPic2(System.Drawing.Image im);

		/// <summary>
		/// Current palette tool. DoDrawLogic turns a right-button Pen stroke into Eraser without
		/// changing this field.
		/// </summary>
		private PaletteConfig.DrawType Mode = PaletteConfig.DrawType.Pen;
		/// <summary>
		/// The pens are created lazily in DisplayControl. CurrentPen draws and fills on the left
		/// button, ErasePen on the right button. ResetPen's colour fills the blank default
		/// background.
		/// </summary>
		private Pen CurrentPen;
		private Pen ErasePen;
		private Pen ResetPen;
		private Bitmap CursorBitmap;

		protected Palette palette1;

		public event ColorChangeEventHandler ForeColorChange;		
		public event ColorChangeEventHandler EraseColorChange;		
		public event PenWidthChangeEventHandler PenWidthChange;

		protected ColourPic _answer = null;

		/// <summary>
		/// Set after the first display outside edit mode, so the palette config is bound only once
		/// there. In edit mode it stays false, so every Display rebinds and redraws the palette.
		/// </summary>
		private bool drawn = false;
		private List<Control> AnswerRenderings = new List<Control>();
		protected bool inEditMode = false;

		/// <summary>
		/// Last mouse point of the current stroke; -1 means no stroke is in progress.
		/// </summary>
		int iOldX = -1;
		int iOldY = -1;

		private bool textHandlerAdded = false;

		public ColourPicCtrl()
			: base()
		{
			this.InitializeComponent();

			this.inEditMode = false;
			// The palette sits at the origin; DisplayControl places the picture box against its
			// right edge.
			this.palette1 = new Palette(new PaletteConfig());
			this.palette1.Location = new System.Drawing.Point(0, 0);
			this.palette1.Anchor = ((AnchorStyles)((AnchorStyles.Top | AnchorStyles.Left)));
			this.Controls.Add(this.palette1);
			this.palette1.Visible = true;

			this.palette1.PenWidthChange += new PenWidthChangeEventHandler(palette1_PenWidthChange);
			this.palette1.ForeColorChange += new ColorChangeEventHandler(palette1_PenChange);
			this.palette1.EraseColorChange += new ColorChangeEventHandler(palette1_ErasePenChange);
			this.palette1.DrawModeChange += new DrawModeChangeEventHandler(palette1_DrawModeChange);
			this.palette1.ResetPicChange += new ResetChangeEventHandler(palette1_ResetPicChange);
            // Reading Handle forces the window handle to exist, which InvokeRequired and
            // BeginInvoke in redrawPic2 rely on.
            IntPtr IntWindowHnd = this.Handle;
		}
		internal override string HowToStr()
		{
			return ClientExam.ClientShell.getLanguagePhrase("Left or Right Click a color to select it for Drawing.");
		}

		internal override void OnScroll(
		    object sender,
		    ScrollEventArgs e)
		{
		}

		/// <summary>
		/// Picks a cursor image for the new mode; a mode not listed keeps the previous cursor
		/// bitmap.
		/// </summary>
		protected void palette1_DrawModeChange(
		    object sender,
		    DrawModeChangeEventArgs e)
		{
			this.Mode = e.Mode;

			switch (this.Mode)
			{
				case PaletteConfig.DrawType.Fill:
				CursorBitmap = ClientExam.Properties.Resources.fillMouse;
				break;
				
				case PaletteConfig.DrawType.Pen:
				CursorBitmap = ClientExam.Properties.Resources.PenMouse;
				break;
				
				case PaletteConfig.DrawType.Eraser:
				CursorBitmap = ClientExam.Properties.Resources.eraserMouse;
				break;

			}
			if (CursorBitmap != null)
			{
				// White pixels become transparent so only the tool shape shows, then the bitmap is
				// turned into an icon handle for the cursor.
				CursorBitmap.MakeTransparent(Color.White);
				IntPtr hBitmap = CursorBitmap.GetHicon();
				Cursor c = new Cursor(hBitmap);
				this.pictureBox1.Cursor = c;
			}
		}

		/// <summary>
		/// Clearing the result makes redrawPic2 rebuild it from the background image, or from a
		/// blank default if there is none.
		/// </summary>
		protected void palette1_ResetPicChange(
		    object sender,
		    EventArgs e)
		{
			_answer.resultingImg = null;
			this.redrawPicture();
			this.pictureBox1.Invalidate();
		}

		protected virtual void palette1_PenChange(
			object sender,
		    ColorChangeEventArgs e)
		{
			this.CurrentPen.Color = e.color;

			if (this.ForeColorChange != null)
			{
				this.ForeColorChange(this, e);
			}
		}

		/// <summary>
		/// In edit mode the erase colour also becomes the reset colour, so the blank default
		/// background takes that colour.
		/// </summary>
		protected virtual void palette1_ErasePenChange(
			object sender,
		    ColorChangeEventArgs e)
		{
			this.ErasePen.Color = e.color;

			if (this.inEditMode)
			{
				this.ResetPen.Color = e.color;
			}
			if (this.EraseColorChange != null)
			{
				this.EraseColorChange(this, e);
			}
		}

		/// <summary>
		/// One width is applied to all three pens, so drawing and erasing strokes always match in
		/// size.
		/// </summary>
		protected virtual void palette1_PenWidthChange(
			object sender,
		    PenWidthChangeEventArgs e)
		{
			this.CurrentPen.Width = e.width;
			this.ErasePen.Width = e.width;
			this.ResetPen.Width = e.width;

			if (this.PenWidthChange != null)
			{
				this.PenWidthChange(this, e);
			}
		}

		/// <summary>
		/// Null questions and questions whose answer is not a ColourPic are ignored, leaving the
		/// current state in place.
		/// </summary>
		protected override void setQuestionToDisplay(
		    examdata.client.examProperties.Question value)
		{
			if (value != null)
			{
				if (value.answerDetail is examdata.client.examProperties.answers.ColourPic)
				{
					this._question = value;
					this._answer = (examdata.client.examProperties.answers.ColourPic)this._question.answerDetail;
					this.UpdateLayout();
					this.Display(); 
				}
			}
		}

		protected override void UpdateLayoutControl()
		{
		    // ReSharper disable once UnusedVariable
            Question loseIt = QuestionToDisplay;
		}

		/// <summary>
		/// Order matters: the pens must exist before redrawPicture, because the queued redraw can
		/// call setupDefaultBack, which reads ResetPen.
		/// </summary>
		protected override void DisplayControl()
		{
			this.SuspendLayout();
			DrawingControl.SuspendDrawing(this);

			this.BackColor = this._answer.BackColor;
			this.Font = DrawingUtils.getFontFromNameAndSize(this._answer.FontFamily, this._answer.FontSize);
            
			this.BackgroundImage = null;
			if (drawn == false)
			{
				if (this.inEditMode == false)
				{
					this.drawn = true;
				}
			
				// A missing palette config is created and stored on the answer itself, so later
				// displays and edits share it.
				if (this._answer.PaletteObj == null)
				{
					this._answer.PaletteObj = new examdata.client.examProperties.answers.PaletteConfig();
				}
				this.palette1.config = this._answer.PaletteObj;
				this.palette1.Display();
			}

			// Pens are made only once; later displays keep the colours and widths set through
			// palette events.
			if (this.ErasePen == null)
			{
				this.ErasePen = new Pen(this._answer.PaletteObj.DefaultBackColor);
				this.ErasePen.StartCap = LineCap.Round;
				this.ErasePen.EndCap = LineCap.Round;
			}

			if (this.ResetPen == null)
			{
				this.ResetPen = new Pen(this._answer.PaletteObj.DefaultBackColor);
				this.ResetPen.StartCap = LineCap.Round;
				this.ResetPen.EndCap = LineCap.Round;
			}

			if (this.CurrentPen == null)
			{
				this.CurrentPen = new Pen(this._answer.PaletteObj.DefaultForeColor);
				this.CurrentPen.StartCap = LineCap.Round;
				this.CurrentPen.EndCap = LineCap.Round;
			}

			this.redrawPicture();
			this.pictureBox1.Location = new Point(this.palette1.Right, 0);
			DrawingControl.ResumeDrawing(this);
			this.ResumeLayout();
			this.OnLayoutAnswerControl(new object(), EventArgs.Empty);
		}




		/// <summary>
		/// Loading the attachment runs off the UI thread, so the image and control size are applied
		/// after DisplayControl has returned.
		/// </summary>
		private void redrawPicture()
		{
			ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedReDrawPic));
		}

		void ThreadedReDrawPic(object obj)
		{
			// The background attachment is looked up by the answer's image ID; if none is found,
			// im stays null.
			AttachmentItem ai = this._answer.massStore.getFileStore().getFileByID(this._answer.getBackgroundImageID());
			Image im = null;
			if (ai != null)
			{
				im = ai.getImageObject();
			}
			redrawPic2(im);
		}

		private void redrawPic2(Image im)
		{
			// When called from the worker thread, the method re-posts itself to the UI thread with
			// the same image and returns.
			if (this.pictureBox1.InvokeRequired)
			{
				pictureBox1.BeginInvoke(new delredrawPic2(redrawPic2), new object[] { im });
				return;
			}

			// Enabled (drawing allowed): resultingImg is the working bitmap. The first time, it is
			// a clone of the background, so strokes never touch the stored attachment image;
			// without a background it is a blank default. Disabled (edit mode or locked): the
			// image is only shown. A background or blank shown there is not stored in
			// resultingImg.
			if (this.pictureBox1.Enabled == true)
			{
				if (this._answer.resultingImg == null)
				{
					if (im != null)
					{
						this._answer.resultingImg = (Image)im.Clone();
					}
				}

				if (this._answer.resultingImg == null)
				{
					this._answer.resultingImg = this.setupDefaultBack();
				}

                if (this._answer.resultingImg != null)
                {
                    this.pictureBox1.Image = this._answer.resultingImg;
                }
			}
			else
			{
                if (this._answer.resultingImg != null)
                {
                    this.pictureBox1.Image = this._answer.resultingImg;
                    // ReSharper disable once RedundantIfElseBlock
                }
                else if (im != null)
				{
					this.pictureBox1.Image = im;
				}
				else
				{
					this.pictureBox1.Image = this.setupDefaultBack();
				}
			}

			// The control covers both children: for example, a picture bottom of 300 and a palette
			// bottom of 250 give a height of 300, and the width runs to the picture's right edge.
			int maxHeight = pictureBox1.Bottom > this.palette1.Bottom ? pictureBox1.Bottom : palette1.Bottom;
			this.Size = new Size(this.pictureBox1.Right, maxHeight);
			
			this.OnLayoutAnswerControl(new object(), EventArgs.Empty);
		}

		/// <summary>
		/// Uses the answer's MinSize, first setting it to StaticValues.minSize when empty, and
		/// clears a bitmap of that size to the reset colour.
		/// </summary>
		private Image setupDefaultBack()
		{
			if (this._answer.MinSize == Size.Empty)
			{
				this._answer.MinSize = StaticValues.minSize;
			}
			Size s = this._answer.MinSize;
			Image im = new Bitmap(s.Width, s.Height);
			using (Graphics g = Graphics.FromImage(im))
			{
				g.Clear(this.ResetPen.Color);
			}
			return im;
		}

		protected override void ControlShutDown()
		{
			this.CurrentPen = null;
			this.AnswerRenderings.Clear();
		    this.pictureBox1.Image = null;
			this.pictureBox1.Dispose();
			if (this.palette1 != null)
			{
				this.palette1.Dispose();
			}
		}

		/// <summary>
		/// Locking for marking disables both drawing and the palette; redrawPic2 then only displays
		/// the image.
		/// </summary>
		internal override void lockDisplayforMarking(
		    bool lockDisplay)
		{
			this.pictureBox1.Enabled =! lockDisplay;
			this.palette1.Enabled =! lockDisplay;
		}

		/// <summary>
		/// A move with the left or right button held continues the stroke. Any other state,
		/// including no button, clears the last point so the next stroke does not join this one.
		/// </summary>
		private void pictureBox1_MouseMove(
		    object sender,
		    MouseEventArgs e)
		{
			switch (e.Button)
			{
				case MouseButtons.Left:
				{
					this.DoDrawLogic(ref this.iOldX, ref this.iOldY, e.X, e.Y, false, false);
					break;
				}
				case MouseButtons.Right:
				{
					this.DoDrawLogic(ref this.iOldX, ref this.iOldY, e.X, e.Y, true, false);
					break;
				}
				default:
				{
					this.iOldX = this.iOldY = -1;
					break;
				}
			}
		}

		private void pictureBox1_MouseDown(
		    object sender,
		    MouseEventArgs e)
		{
			switch (e.Button)
			{
				case MouseButtons.Left:
				{
					this.DoDrawLogic(ref this.iOldX, ref this.iOldY, e.X, e.Y, false, true);
					break;
				}
				case MouseButtons.Right:
				{
					this.DoDrawLogic(ref this.iOldX, ref this.iOldY, e.X, e.Y, true, true);
					break;
				}
				default:
				{
					this.iOldX = this.iOldY = -1;
					break;
				}
			}
		}

        /// <summary>
        /// OldX and OldY are passed in as the iOldX and iOldY fields and updated in place. Example:
        /// a press at (10,10) with OldX at -1 draws a dot from (10,10) to (10,10), which shows
        /// thanks to the round caps. A move to (15,12) then draws from (10,10) to (15,12) and
        /// stores (15,12).
        /// </summary>
        private void DoDrawLogic(ref int OldX, ref int OldY, int X, int Y, bool rightButton, bool IsMouseDown)
		{
			this.PictureHasBeenEdited();
			if (OldX == -1)
			{
				OldX = X;
				OldY = Y;
			}
			
			// With no image yet, drawing goes onto a blank bitmap the size of the whole control.
			if (this.pictureBox1.Image == null)
			{
				this.pictureBox1.Image = new System.Drawing.Bitmap(this.Size.Width, this.Size.Height);
			}


			PaletteConfig.DrawType m = this.Mode;

            // The right button erases only in Pen mode; in Eraser mode it still erases, and in
            // Fill mode it fills with the erase colour instead.
            if (rightButton)
            {
                if (this.Mode == PaletteConfig.DrawType.Pen)
                {
                    m = PaletteConfig.DrawType.Eraser;
                }
            }


            switch (m)
			{

					case PaletteConfig.DrawType.Pen:
					case PaletteConfig.DrawType.Eraser:
					{
						Pen p;

						if (m == PaletteConfig.DrawType.Eraser)
						{
							p = this.ErasePen;
						}
						else
						{
							p = this.CurrentPen;
						}
						using (Graphics g = Graphics.FromImage(this.pictureBox1.Image))
						{
							g.DrawLine(p, OldX, OldY, X, Y);
							this.pictureBox1.Invalidate();
							OldX = X;
							OldY = Y;
						}
						break;
					}
					case PaletteConfig.DrawType.Fill:
					{
                        if (rightButton)
						{
							FloodFill((Bitmap)this.pictureBox1.Image, X, Y, this.ErasePen.Color);
						}
						else
						{
							FloodFill((Bitmap)this.pictureBox1.Image, X, Y, this.CurrentPen.Color);
						}
						this.pictureBox1.Invalidate();
						break;
					}
				}
		}

		/// <summary>
		/// Four-way breadth-first fill: every pixel that connects to (x,y) and has the start
		/// pixel's exact ARGB value gets the fill colour. The bits are locked as 32bpp ARGB and
		/// copied to an int array with Stride/4 ints per row. For example, a stride of 400 puts
		/// pixel (3,2) at index 3 + 2*100 = 203.
		/// </summary>
		public void FloodFill(Bitmap bitmap, int x, int y, Color color)
		{
			Rectangle bounds = new Rectangle(0, 0, bitmap.Width, bitmap.Height);
			System.Drawing.Imaging.BitmapData bitmapData = bitmap.LockBits(bounds, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format32bppArgb);

			int[] bits = new int[bitmapData.Stride / 4 * bitmapData.Height];
			System.Runtime.InteropServices.Marshal.Copy(bitmapData.Scan0, bits, 0, bits.Length);
			try
			{
				LinkedList<Point> checkPixels = new LinkedList<Point>();
                int fillArgb = color.ToArgb();

                int targetArgB = bits[x + (y * bitmapData.Stride / 4)];
				// The start pixel is recoloured first. If it already held the fill colour, the
				// search is skipped: recoloured pixels would still match the target, and the queue
				// would never drain.
				bits[x + (y * bitmapData.Stride / 4)] = fillArgb;
				if (targetArgB != fillArgb)
				{
					checkPixels.AddLast(new Point(x, y));
					Point[] checkOffsets = new Point[] {new Point(0, -1), new Point(0, 1), new Point(-1, 0), new Point(1, 0)};
					while (checkPixels.Count > 0)
					{
						Point currPoint = checkPixels.First.Value;
						checkPixels.RemoveFirst();

						foreach (Point offset in checkOffsets)
						{
							Point testPoint = new Point(currPoint.X + offset.X, currPoint.Y + offset.Y);
							// Bounds are checked before indexing. A pixel is recoloured as it is
							// queued, so it no longer matches and can't be queued twice.
							if ((testPoint.X >= 0 && testPoint.Y >= 0) && (testPoint.X < bitmapData.Width && testPoint.Y < bitmapData.Height) && bits[testPoint.X + (testPoint.Y * bitmapData.Stride / 4)] == targetArgB)
							{
								checkPixels.AddLast(testPoint);
								bits[testPoint.X + (testPoint.Y * bitmapData.Stride / 4)] = fillArgb;
							}
						}
					}
				}

				// Writes the changed pixels back into the bitmap before it is unlocked.
				System.Runtime.InteropServices.Marshal.Copy(bits, 0, bitmapData.Scan0, bits.Length);
			}
			catch (Exception ex)
			{
				Log.LogMessage("exam.client.coloupiccontrol", LogLevel.Error,  "exception in FloodFill error={0}", ex);
			}
			bitmap.UnlockBits(bitmapData);
		}

		/// <summary>
		/// Hook run before every mouse draw or fill; the base version does nothing.
		/// </summary>
		protected virtual void PictureHasBeenEdited()
		{
		}

		public void UpdatePaletteDisplay()
		{
			this.Display();
		}
		protected override void Dispose(
		    bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		#region Component_Designer_generated_code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.pictureBox1 = new System.Windows.Forms.PictureBox();
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
			this.SuspendLayout();
			// 
			// pictureBox1
			// 
			this.pictureBox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			this.pictureBox1.Location = new System.Drawing.Point(75, 0);
			this.pictureBox1.Name = "pictureBox1";
			this.pictureBox1.Size = new System.Drawing.Size(100, 50);
			this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
			this.pictureBox1.TabIndex = 0;
			this.pictureBox1.TabStop = false;
			this.pictureBox1.MouseDown += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseDown);
			this.pictureBox1.MouseMove += new System.Windows.Forms.MouseEventHandler(this.pictureBox1_MouseMove);
			// 
			// ColourPicCtrl
			// 
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			this.AutoSize = true;
			this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
			this.Controls.Add(this.pictureBox1);
			this.Name = "ColourPicCtrl";
			this.Size = new System.Drawing.Size(178, 53);
			((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
		
		System.ComponentModel.IContainer components=null;
		protected System.Windows.Forms.PictureBox pictureBox1;
	}
	
	/// <summary>
	/// The picture box is disabled, so redrawPic2 only displays the image. inEditMode keeps drawn
	/// false, so each Display rebinds the palette, and the erase colour doubles as the reset
	/// colour.
	/// </summary>
	public class EditColourPicCtrl:ColourPicCtrl, IEditMode
	{		
		public EditColourPicCtrl():
			base()
		{
			this.inEditMode = true;
			this.pictureBox1.Enabled = false;

			// Removing a new delegate with the same target and method detaches the handlers the
			// base constructor added. Palette mode and reset changes then no longer change the
			// cursor or clear the result.
			this.palette1.DrawModeChange -= new DrawModeChangeEventHandler(this.palette1_DrawModeChange);
			this.palette1.ResetPicChange -= new ResetChangeEventHandler(this.palette1_ResetPicChange);

		}

		public override void showPanelForBackground()
		{
			this.Display();
			this.palette1.Enabled = false;
		}
		
		public void showPalette()
		{
			this.palette1.Enabled = true;
			this.Display();
		}
		
		ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
		{
			return new ClientExam.QuestionWizard.SuperEditPanel[]{new ClientExam.QuestionWizard.ColorPicEditPanels.EditPanelColorPicPalette(this._answer, this), new ClientExam.QuestionWizard.EditPanelGenericBackImg(this._answer, this)};
		}

		/// <summary>
		/// A background image ID of uint.MaxValue is treated as no image, and the default minimum
		/// size is used; otherwise the image's size is used.
		/// </summary>
		public override void calcMinSize()
		{
			if (this._question != null)
			{
				if (this._answer.getBackgroundImageID() != uint.MaxValue)
				{
					this._answer.MinSize = this._answer.getBackgroundImage().Size;
				}
				if (this._answer.getBackgroundImageID() == uint.MaxValue)
				{
	                this._answer.MinSize = StaticValues.minSize;
				}
			}
		}

		protected override void PictureHasBeenEdited()
		{
		}

		/// <summary>
		/// Saves the answer back into its store, then redisplays the control.
		/// </summary>
		private void ItemUpdate()
		{
			this._answer.updateMeInStore();
			this.Display();
		}

	}	

}
