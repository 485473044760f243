/*
 * Draws a horizontal row of numbered question tiles inside a container panel, with scroll arrows
 * in the margins on either side. Tiles before the selected question, the selected one and later
 * ones each get their own pre-rendered background. Setting NumberOfQuestions or resizing decides
 * whether the tiles overflow the container: if they do, arrows are drawn and the inner strip
 * scrolls; if not, the strip is centred. Holding the mouse down over the control starts a timer
 * that slides the strip five tiles per tick, marshalled onto the UI thread, until an end is
 * reached or the mouse is released or leaves. Clicking a tile selects it and raises
 * SelectionChanged, while SetArrows swaps arrow bitmaps to match the mouse and the scroll
 * position.
 */
using examdata;
using examlib.Usercontrols;

using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using System.Timers;

namespace examlib.UserControls
{
	public class QNumberDisplay : UserControl
	{
		/// <summary>
		/// Left position of the strip in container coordinates when all tiles fit; set to 0 when
		/// they overflow and the strip scrolls instead.
		/// </summary>
		private int iLeftOffset;
        /// <summary>
        /// Size of one tile; every tile index to pixel conversion multiplies or divides by its
        /// width, so tile i starts at x = 48 * i on the strip.
        /// </summary>
        private readonly Size numSize = new Size(48, 32);
		private Bitmap bmpDone;
		private Bitmap bmpCurrent;
		private Bitmap bmpNotYet;
		private Bitmap bmpLeftArrowDefault;
		private Bitmap bmpRightArrowDefault;
		private Bitmap bmpLeftArrowDisabled;
		private Bitmap bmpRightArrowDisabled;
		private Bitmap bmpLeftArrowHighlighted;
		private Bitmap bmpRightArrowHighlighted;
		private Bitmap bmpLeftArrowDown;
		private Bitmap bmpRightArrowDown;
		/// <summary>
		/// The left and right bitmaps drawn by OnPaint, each pointing at one of the four
		/// pre-rendered variants for that side.
		/// </summary>
		private Bitmap bmpLeftArrow;
		private Bitmap bmpRightArrow;
		/// <summary>
		/// True only when the tiles are wider than the container; OnPaint and the scroll handlers
		/// do nothing with the arrows otherwise.
		/// </summary>
		private bool drawArrows = true;
		private bool movingLeft;
		private bool movingRight;
		/// <summary>
		/// Cleared by mouse up or leave, or when a timer step reaches an end; the next tick then
		/// stops the timer and clears the direction flags.
		/// </summary>
		private bool moving;
		private System.Timers.Timer panelMoveTimer = new System.Timers.Timer();
		private Font fnt = new Font(FontFamily.GenericSansSerif, 16);
		private EventHandler selectionChanged;
		private int _NumberOfQuestions;
		/// <summary>
		/// -1 means no question is selected yet; painting then shows every tile as not yet reached.
		/// </summary>
		private int _iSelectedQuestion = -1;
		private bool _bAllowNumberSelection = true;
		private System.ComponentModel.IContainer components;
		private DoubleBufferedPanel pnlDisplayCont;
		private DoubleBufferedPanel pnlNumbers;

		/// <summary>
		/// Thread-safe subscription without a lock: the handler list is combined or removed on a
		/// snapshot and written back with CompareExchange, retrying if another thread changed the
		/// field in between.
		/// </summary>
		public event EventHandler SelectionChanged
		{
			add
			{
				EventHandler eventHandler;
				EventHandler eventHandler2 = this.selectionChanged;
								do 
				{
					eventHandler = eventHandler2;
					EventHandler value2 = (EventHandler)Delegate.Combine(eventHandler, value);
					eventHandler2 = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.selectionChanged, value2, eventHandler);
				}
				while (eventHandler2 != eventHandler);
			}
			remove
			{
				EventHandler eventHandler;
				EventHandler eventHandler2 = this.selectionChanged;
								do 
				{
					eventHandler = eventHandler2;
					EventHandler value2 = (EventHandler)Delegate.Remove(eventHandler, value);
					eventHandler2 = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.selectionChanged, value2, eventHandler);
				}
				while (eventHandler2 != eventHandler);
			}
		}

		/// <summary>
		/// Number of tiles to draw; changing it recomputes overflow, strip width and position,
		/// keeping the current selection in view or showing the first tile when nothing is
		/// selected.
		/// </summary>
		public int NumberOfQuestions
		{
			get
			{
				return this._NumberOfQuestions;
			}
			set
			{
				this._NumberOfQuestions = value;
				// Keeps the container centred with equal margins: with the control 1280 wide and
				// the container at X = 40, the width is 1280 - 80 = 1200.
				this.pnlDisplayCont.Width = base.Width - this.pnlDisplayCont.Location.X*2;
				// Example: 30 questions need 30 * 48 = 1440 pixels, more than 1200, so arrows are
				// shown; 20 questions need 960, so the strip is centred with offset 1200/2 - 960/2
				// = 120.
				if (this.NumberOfQuestions*numSize.Width > this.pnlDisplayCont.Width)
				{
					this.drawArrows = true;
					this.pnlNumbers.Width = this.NumberOfQuestions*numSize.Width;
					this.iLeftOffset = 0;
				}
				else
				{
					this.drawArrows = false;
					this.pnlNumbers.Width = this.pnlDisplayCont.Width;
					this.iLeftOffset = this.pnlDisplayCont.Size.Width/2 - this._NumberOfQuestions*numSize.Width/2;
				}
				this.pnlNumbers.Width = this.NumberOfQuestions*numSize.Width;
				if (this._iSelectedQuestion > -1)
				{
					this.PositionPanel2BasedOnSelectedQuestion(this._iSelectedQuestion);
				}
				else
				{
					this.PositionPanel2BasedOnSelectedQuestion(0);
				}
				base.Invalidate();
			}
		}

		/// <summary>
		/// Setting this moves the strip to show the question and repaints it but does not raise
		/// SelectionChanged; only a click on a tile raises it.
		/// </summary>
		public int SelectedQuestion
		{
			get
			{
				return this._iSelectedQuestion;
			}
			set
			{
				// The new value is accepted only inside 0..NumberOfQuestions-1; setting the
				// same value again does nothing.
				if (value >= 0 && value < this.NumberOfQuestions && this._iSelectedQuestion != value)
				{
					this._iSelectedQuestion = value;
					this.PositionPanel2BasedOnSelectedQuestion(this._iSelectedQuestion);
					this.pnlNumbers.Invalidate();
					// Position is ignored here so both arrows are set from the scroll position
					// alone.
					this.SetArrows(Point.Empty, true, false);
				}
			}
		}

		public bool bAllowNumberSelection
		{
			get
			{
				return this._bAllowNumberSelection;
			}
			set
			{
				this._bAllowNumberSelection = value;
			}
		}

		/// <summary>
		/// InitializeComponent must run first because CreateBitmaps sizes the arrow images from the
		/// container's left margin and the control's height. The left arrow starts disabled since
		/// the strip starts at its leftmost position.
		/// </summary>
		public QNumberDisplay()
		{
			this.InitializeComponent();
			this.pnlNumbers.BackColor = Theme.ArrowBackColor;
            this.pnlDisplayCont.BackColor = Theme.ArrowBackColor;
			this.pnlNumbers.Paint += new PaintEventHandler(this.pnlNumbers_Paint);
			this.pnlNumbers.MouseUp += new MouseEventHandler(this.pnlNumbers_Up);
			this.pnlNumbers.Location = new Point(0, 0);
			this.pnlNumbers.Size = this.pnlDisplayCont.Size;
			this.CreateBitmaps();
			this.bmpLeftArrow = this.bmpLeftArrowDisabled;
			this.bmpRightArrow = this.bmpRightArrowDefault;
			base.Invalidate();
			this.pnlNumbers.Invalidate();
			base.MouseMove += new MouseEventHandler(this.QNumberDisplay_MouseMove);
			base.MouseLeave += new EventHandler(this.QNumberDisplay_MouseLeave);
			base.MouseDown += new MouseEventHandler(this.QNumberDisplay_MouseDown);
			base.MouseUp += new MouseEventHandler(this.QNumberDisplay_MouseUp);
			// System.Timers.Timer raises Elapsed on a thread-pool thread, so each tick goes
			// through ThreadedpanelMove to reach the UI thread.
			this.panelMoveTimer.Interval = 300;
			this.panelMoveTimer.Elapsed += new ElapsedEventHandler(this.panelMoveTimer_Tick);
			this.panelMoveTimer.AutoReset = true;
		}

        private delegate void delPanelMove();
        private void panelMoveTimer_Tick(object sender, System.Timers.ElapsedEventArgs e)
        {
            ThreadedpanelMove();
        }
        /// <summary>
        /// Moves the strip one step in the current direction and clamps it at either end; when a
        /// clamp happens or moving was cleared by the mouse handlers, the timer is stopped and both
        /// direction flags reset.
        /// </summary>
        private void ThreadedpanelMove()
        {
            // Called from a timer thread, the method re-posts itself with BeginInvoke and returns,
            // so the panel is only touched on the thread that owns it.
            if (this.pnlNumbers.InvokeRequired)
            {
                delPanelMove d = new delPanelMove(ThreadedpanelMove);
                this.BeginInvoke(d);
                return;
            }

			// One step is five tiles, 240 pixels.
			int moveval = numSize.Width*5;
			if (this.movingLeft)
			{
                this.pnlNumbers.Left = this.pnlNumbers.Left + moveval;
                if (this.pnlNumbers.Left > 0)
				{
                    this.pnlNumbers.Left = 0;
					this.moving = false;
				}
			}
			if (this.movingRight)
			{
                // Example with a 1440-wide strip in a 1200-wide container: from Left 0 a step
                // gives -240, Right 1200, so it stays; the next gives -480, Right 960 < 1200, so
                // Left is clamped to 1200 - 1440 = -240 and scrolling stops.
                this.pnlNumbers.Left = this.pnlNumbers.Left - moveval;
				if (this.pnlNumbers.Right < this.pnlDisplayCont.Width)
				{
                    this.pnlNumbers.Left = this.pnlDisplayCont.Width - this.pnlNumbers.Width;
					this.moving = false;
				}
			}
            this.pnlNumbers.Invalidate();
            if (!this.moving)
            {
                this.panelMoveTimer.Stop();
                this.movingRight = false;
                this.movingLeft = false;
            }
        }

		private void QNumberDisplay_MouseUp(object sender, MouseEventArgs e)
		{
			this.moving = false;
            this.panelMoveTimer.Stop();
            this.SetArrows(e.Location, false, false);
		}

		/// <summary>
		/// A press in the left half scrolls toward lower numbers and in the right half toward
		/// higher ones. The first step runs at once so the strip moves without waiting 300 ms for
		/// the first tick.
		/// </summary>
		private void QNumberDisplay_MouseDown(object sender, MouseEventArgs e)
		{
			if (this.drawArrows)
			{
				// Uses the current cursor position converted to client coordinates rather than the
				// event location.
				Point pt = base.PointToClient(Control.MousePosition);
				if (pt.X < base.Width/2)
				{
					this.movingLeft = true;
					this.movingRight = false;
				}
				else if (pt.X > base.Width/2)
				{
					this.movingRight = true;
					this.movingLeft = false;
				}
				this.moving = true;
				this.ThreadedpanelMove();
                this.panelMoveTimer.Start();
			}
			this.SetArrows(e.Location, false, e.Button == MouseButtons.Left);
		}

		private void QNumberDisplay_MouseLeave(object sender, EventArgs e)
		{
			this.moving = false;
            this.panelMoveTimer.Stop();
			this.SetArrows(Point.Empty, true, false);
		}

		private void QNumberDisplay_MouseMove(object sender, MouseEventArgs e)
		{
			this.SetArrows(e.Location, false, e.Button == MouseButtons.Left);
		}

		/// <summary>
		/// Chooses each arrow's bitmap: over the left margin it shows pressed or highlighted,
		/// elsewhere the default, and disabled whenever the strip cannot scroll further that way.
		/// Each change invalidates the control only when the bitmap actually differs, so mouse
		/// moves do not repaint needlessly.
		/// </summary>
		private void SetArrows(Point ptMouse, bool bIgnoreMousePosition, bool bMouseDown)
		{
			if (ptMouse.X < this.pnlDisplayCont.Left && !bIgnoreMousePosition)
			{
                // The left arrow is live whenever the strip is not at Left 0, meaning some earlier
                // tiles are hidden.
                if (pnlNumbers.Left != 0)
				{
					if (bMouseDown)
					{
						if (this.bmpLeftArrow != this.bmpLeftArrowDown)
						{
							this.bmpLeftArrow = this.bmpLeftArrowDown;
							base.Invalidate();
						}
					}
					else if (this.bmpLeftArrow != this.bmpLeftArrowHighlighted)
					{
						this.bmpLeftArrow = this.bmpLeftArrowHighlighted;
						base.Invalidate();
					}
				}
				else if (this.bmpLeftArrow != this.bmpLeftArrowDisabled)
				{
					this.bmpLeftArrow = this.bmpLeftArrowDisabled;
					base.Invalidate();
				}
			}
            else if (pnlNumbers.Left != 0)
			{
				if (this.bmpLeftArrow != this.bmpLeftArrowDefault)
				{
					this.bmpLeftArrow = this.bmpLeftArrowDefault;
					base.Invalidate();
				}
			}
			else if (this.bmpLeftArrow != this.bmpLeftArrowDisabled)
			{
				this.bmpLeftArrow = this.bmpLeftArrowDisabled;
				base.Invalidate();
            }
            if (ptMouse.X > this.pnlDisplayCont.Right && !bIgnoreMousePosition)
			{
                // The right arrow is live while the strip extends more than 2 pixels past the
                // container's right edge.
                if (pnlNumbers.Right > this.pnlDisplayCont.Width + 2)
				{
					if (bMouseDown)
					{
						if (this.bmpRightArrow != this.bmpRightArrowDown)
						{
							this.bmpRightArrow = this.bmpRightArrowDown;
							base.Invalidate();
							return;
						}
					}
					else if (this.bmpRightArrow != this.bmpRightArrowHighlighted)
					{
						this.bmpRightArrow = this.bmpRightArrowHighlighted;
						base.Invalidate();
						return;
					}
				}
				else if (this.bmpRightArrow != this.bmpRightArrowDisabled)
				{
					this.bmpRightArrow = this.bmpRightArrowDisabled;
					base.Invalidate();
					return;
				}
			}
            else if ((pnlNumbers.Right > this.pnlDisplayCont.Width + 2))
			{
				if (this.bmpRightArrow != this.bmpRightArrowDefault)
				{
					this.bmpRightArrow = this.bmpRightArrowDefault;
					base.Invalidate();
					return;
				}
			}
			else if (this.bmpRightArrow != this.bmpRightArrowDisabled)
			{
				this.bmpRightArrow = this.bmpRightArrowDisabled;
				base.Invalidate();
			}
		}

		/// <summary>
		/// Repeats the overflow and centring calculation of the NumberOfQuestions setter for the
		/// new width, then repositions the strip around the current selection.
		/// </summary>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			this.pnlDisplayCont.Width = base.Width - this.pnlDisplayCont.Location.X*2;
			if (this.NumberOfQuestions*numSize.Width > this.pnlDisplayCont.Width)
			{
				this.drawArrows = true;
				this.pnlNumbers.Width = this.NumberOfQuestions*numSize.Width;
				this.iLeftOffset = 0;
			}
			else
			{
				this.drawArrows = false;
				this.pnlNumbers.Width = this.pnlDisplayCont.Width;
				this.iLeftOffset = this.pnlDisplayCont.Size.Width/2 - this._NumberOfQuestions*numSize.Width/2;
			}
			this.pnlNumbers.Width = this.NumberOfQuestions*numSize.Width;
			this.PositionPanel2BasedOnSelectedQuestion(this._iSelectedQuestion);
			base.Invalidate();
		}

		/// <summary>
		/// Maps the click to a tile by its offset from the strip's left edge: with the cursor at X
		/// = 300 in the container and the strip at Left -240, (300 + 240) / 48 = 11 by integer
		/// division, which is the tile labelled 12.
		/// </summary>
		private void pnlNumbers_Up(object sender, EventArgs e)
		{
			if (this._bAllowNumberSelection)
			{
				Point pt = this.pnlDisplayCont.PointToClient(Control.MousePosition);
				int idx = (pt.X - this.pnlNumbers.Location.X)/numSize.Width;
				this.PositionPanel2BasedOnSelectedQuestion(idx);
				if (this.selectionChanged != null)
				{
					this.selectionChanged(this, new EventArgs());
				}
			}
		}

		/// <summary>
		/// Stores ix as the selection and places the strip. With arrows, Left = -r.X + half the
		/// container width puts tile ix's left edge at the centre, then clamps to both ends;
		/// without arrows the strip sits at the centring offset.
		/// </summary>
		private void PositionPanel2BasedOnSelectedQuestion(int ix)
		{
			this._iSelectedQuestion = ix;
			Rectangle r = this.GetItemRectFromidx(ix);
			this.pnlNumbers.Width = this.NumberOfQuestions*numSize.Width;
            if (this.NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
			{
				this.iLeftOffset = 0;
			}
			else
			{
				this.iLeftOffset = this.pnlDisplayCont.Size.Width/2 - this._NumberOfQuestions*numSize.Width/2;
			}
			if (this.drawArrows)
			{
				// Example in a 1200-wide container with 30 tiles: ix = 20 gives r.X = 960 and Left
				// = 600 - 960 = -360, whose Right of 1080 is below 1200, so Left becomes -240; ix
				// = 3 gives 600 - 144 = 456, clamped to 0.
				this.pnlNumbers.Left = this.iLeftOffset - r.X + this.pnlDisplayCont.Size.Width/2;
				if (this.pnlNumbers.Left > 0)
				{
                    this.pnlNumbers.Left = 0;
				}
				if (this.pnlNumbers.Right < this.pnlDisplayCont.Width)
				{
                    this.pnlNumbers.Left = this.pnlDisplayCont.Width - pnlNumbers.Width;
				}
			}
			else
			{
                this.pnlNumbers.Left = iLeftOffset;
			}
			this.pnlNumbers.Invalidate();
			this.SetArrows(Point.Empty, true, false);
		}

		/// <summary>
		/// Tile rectangle in strip coordinates; the fixed y of 8 matches the vertical offset used
		/// when painting.
		/// </summary>
		private Rectangle GetItemRectFromidx(int idx)
		{
            return new Rectangle(idx * numSize.Width, 8, numSize.Width, numSize.Height);
		}

		/// <summary>
		/// Reports whether a tile's left edge, shifted by the strip position, lies within 100
		/// pixels outside the primary screen's width, so far-off tiles are skipped during painting.
		/// </summary>
		private bool IsItemOnScreen(int idx)
		{
			Rectangle r = this.GetItemRectFromidx(idx);
			int iItemX = r.X;
			if (iItemX + this.pnlNumbers.Location.X > -100)
			{
				if (iItemX + this.pnlNumbers.Location.X < Screen.PrimaryScreen.Bounds.Width + 100)
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Paints every tile in view: earlier tiles get the done image, the selected tile the
		/// current image, and later ones the not yet image, each with its 1-based number centred on
		/// it.
		/// </summary>
		private void pnlNumbers_Paint(object sender, PaintEventArgs e)
		{
            e.Graphics.Clear(examdata.Theme.ArrowBackColor);
			if (this.NumberOfQuestions > 0)
			{
				for (int i = 0; i < this.NumberOfQuestions; i++)
				{
					if (this.IsItemOnScreen(i))
					{
						string strDisplay = string.Format("{0}", i + 1);
						SizeF s = e.Graphics.MeasureString(strDisplay, this.fnt);
						// Centres the label on its tile: tile i's centre is at 48 * i + 24
						// horizontally and 8 + 16 vertically, and half the measured text size is
						// subtracted from each.
						PointF textLoc = new PointF((float)(numSize.Width*i + numSize.Width/2) - s.Width/2f, (float)(8 + numSize.Height/2) - s.Height/2.0f);
						Rectangle r = new Rectangle(numSize.Width*i, 8, numSize.Width, numSize.Height);
						if (i < this._iSelectedQuestion)
						{
							using (Brush b = new SolidBrush(Theme.DarkBackColour))
							{
								e.Graphics.DrawImageUnscaled(this.bmpDone, r.Location);
								e.Graphics.DrawString(strDisplay, this.fnt, b, textLoc);
							}
						}
						else if (i == this._iSelectedQuestion)
						{
							e.Graphics.DrawImageUnscaled(this.bmpCurrent, r.Location);
							using (Brush b2 = new SolidBrush(Theme.NavigationBrush))
							{
								e.Graphics.DrawString(strDisplay, this.fnt, b2, textLoc);
							}
						}
						else
						{
							using (Brush b3 = new SolidBrush(Theme.ForeColour))
							{
								e.Graphics.DrawImageUnscaled(this.bmpNotYet, r.Location);
								e.Graphics.DrawString(strDisplay, this.fnt, b3, textLoc);
							}
						}
					}
				}
			}
		}

		/// <summary>
		/// Paints only the arrows on the control itself; the number strip is painted by the panel.
		/// The right arrow starts at the container's right edge, filling the right margin.
		/// </summary>
		protected override void OnPaint(PaintEventArgs e)
		{
            e.Graphics.Clear(examdata.Theme.ArrowBackColor);
			if (this.drawArrows)
			{
				e.Graphics.DrawImageUnscaled(this.bmpLeftArrow, 0, 0);
				e.Graphics.DrawImageUnscaled(this.bmpRightArrow, this.pnlDisplayCont.Right, 0);
			}
		}

		/// <summary>
		/// Renders all images once: three tile backgrounds from a rounded button path inset one
		/// pixel on each side, and eight arrow images the width of the container's left margin and
		/// the full control height. Default and disabled arrows differ only by fill colour;
		/// highlighted and pressed ones also get a border.
		/// </summary>
		private void CreateBitmaps()
		{
            this.bmpDone = new Bitmap(numSize.Width, numSize.Height);
            this.bmpCurrent = new Bitmap(numSize.Width, numSize.Height);
            this.bmpNotYet = new Bitmap(numSize.Width, numSize.Height);
            using (GraphicsPath pth = DrawingUtils.CreateButtonPath(new Rectangle(1, 0, numSize.Width - 2, numSize.Height), Theme.ButtonCornerRadius, Theme.circular))
            {
			using (Graphics gr = Graphics.FromImage(this.bmpDone))
			{
				gr.Clear(Theme.ArrowBackColor);
				DrawingUtils.Drawbck(gr, Theme.QNumDoneBackColor, Theme.QNumDoneBackColorDark, pth);
			}
			using (Graphics gr2 = Graphics.FromImage(this.bmpCurrent))
			{
				gr2.Clear(Theme.ArrowBackColor);
				DrawingUtils.Drawbck(gr2, Theme.ArrowForeColor, Theme.ArrowForeColorDark, pth);
			}
			using (Graphics gr3 = Graphics.FromImage(this.bmpNotYet))
			{
				gr3.Clear(Theme.ArrowBackColor);
				DrawingUtils.Drawbck(gr3, Theme.DarkBackColour, Theme.VDarkBackColour, pth);
			}
            }
			this.bmpLeftArrowDefault = new Bitmap(this.pnlDisplayCont.Left, base.Height);
			this.bmpRightArrowDefault = new Bitmap(this.pnlDisplayCont.Left, base.Height);
			using (Graphics gr4 = Graphics.FromImage(this.bmpLeftArrowDefault))
			{
				gr4.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr4, arr, Theme.ArrowForeColor, false);
				}
			}
			using (Graphics gr5 = Graphics.FromImage(this.bmpRightArrowDefault))
			{
				gr5.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr2 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr5, arr2, Theme.ArrowForeColor, false);
				}
			}
			this.bmpLeftArrowDisabled = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr6 = Graphics.FromImage(this.bmpLeftArrowDisabled))
			{
				gr6.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr3 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr6, arr3, Theme.ArrowDisabledColor, false);
				}
			}
			this.bmpRightArrowDisabled = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr7 = Graphics.FromImage(this.bmpRightArrowDisabled))
			{
				gr7.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr4 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr7, arr4, Theme.ArrowDisabledColor, false);
				}
			}
			this.bmpLeftArrowHighlighted = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr8 = Graphics.FromImage(this.bmpLeftArrowHighlighted))
			{
				gr8.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr5 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr8, arr5, Theme.ArrowForeColor, true);
				}
			}
			this.bmpRightArrowHighlighted = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr9 = Graphics.FromImage(this.bmpRightArrowHighlighted))
			{
				gr9.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr6 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr9, arr6, Theme.ArrowForeColor, true);
				}
			}
			this.bmpLeftArrowDown = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr10 = Graphics.FromImage(this.bmpLeftArrowDown))
			{
				gr10.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr7 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0, 0,
					this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr10, arr7, Theme.ArrowForeColor, true);
				}
			}
			this.bmpRightArrowDown = new Bitmap(this.bmpLeftArrowDefault.Width, this.bmpLeftArrowDefault.Height);
			using (Graphics gr11 = Graphics.FromImage(this.bmpRightArrowDown))
			{
				gr11.Clear(Theme.ArrowBackColor);
				using (GraphicsPath arr8 = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0, 
					0, this.pnlDisplayCont.Left, base.Height)))
				{
					this.DrawArrow(gr11, arr8, Theme.ArrowForeColor, true);
				}
			}
		}

		/// <summary>
		/// Fills the arrow path antialiased, with a radial gradient from c at the centre to
		/// translucent grey at the edges when the theme is circular, otherwise with solid c, and
		/// optionally outlines it with a 2-pixel border pen.
		/// </summary>
		private void DrawArrow(Graphics g, GraphicsPath path, Color c, bool bDrawBorder)
		{
			g.SmoothingMode = SmoothingMode.AntiAlias;
			if (Theme.circular)
			{
				using (PathGradientBrush pgb = new PathGradientBrush(path.PathPoints, WrapMode.Clamp))
				{
					pgb.CenterColor = c;
					Color[] colors = new Color[]
					{
						Color.FromArgb(64, 80, 80, 80)
					};
					pgb.SurroundColors = colors;
					g.FillPath(pgb, path);
				}
			}
			else
			{
				using (Brush br = new SolidBrush(c))
				{
					g.FillPath(br, path);
				}
			}
			if (bDrawBorder)
			{
				using (Pen p = new Pen(Theme.ArrowBorderColor, 2f))
				{
					g.DrawPath(p, path);
				}
			}
		}

        /// <summary>
        /// Fills the ellipse inscribed in rect with a radial gradient from the foreground colour at
        /// its centre to the background colour at its edge.
        /// </summary>
        private void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, Rectangle rect)
        {
			using (GraphicsPath pth = new GraphicsPath())
			{	
				pth.AddEllipse(rect);
	            using (PathGradientBrush pgb = new PathGradientBrush(pth))
	            {
	            	pgb.CenterColor = colForegrnd;
	            	Color[] colors = new Color[]
	            	{
	            		colBackgrnd
					};
	            	pgb.SurroundColors = colors;
	            	g.FillEllipse(pgb, rect);
	            }
			}
		}



		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The container sits 40 pixels from the left, leaving margins for the arrows, and is
		/// anchored on all sides so it stretches with the control; the strip starts at the
		/// container's origin.
		/// </summary>
		private void InitializeComponent()
		{
            this.pnlDisplayCont = new examlib.UserControls.DoubleBufferedPanel();
            this.pnlNumbers = new examlib.UserControls.DoubleBufferedPanel();
            this.pnlDisplayCont.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlDisplayCont
            // 
            this.pnlDisplayCont.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlDisplayCont.Controls.Add(this.pnlNumbers);
            this.pnlDisplayCont.Location = new System.Drawing.Point(40, 0);
            this.pnlDisplayCont.Name = "panel1";
            this.pnlDisplayCont.Size = new System.Drawing.Size(1200, 48);
            this.pnlDisplayCont.TabIndex = 0;
            // 
            // pnlNumbers
            // 
            this.pnlNumbers.Location = new System.Drawing.Point(0, 0);
            this.pnlNumbers.Name = "panel2";
            this.pnlNumbers.Size = new System.Drawing.Size(1199, 48);
            this.pnlNumbers.TabIndex = 0;
            // 
            // QNumberDisplay
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.Controls.Add(this.pnlDisplayCont);
            this.MinimumSize = new System.Drawing.Size(100, 48);
            this.Name = "QNumberDisplay";
            this.Size = new System.Drawing.Size(1280, 48);
            this.pnlDisplayCont.ResumeLayout(false);
            this.ResumeLayout(false);

		}
    }

    /// <summary>
    /// Panel with double buffering turned on, so the strip is drawn off-screen and shown at once
    /// while it scrolls or repaints.
    /// </summary>
    public class DoubleBufferedPanel : Panel
    {
        public DoubleBufferedPanel()
        {
            // Set the value of the double-buffering style bits to true.
            this.DoubleBuffered = true;
        }
    }


}
