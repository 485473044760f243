/*
 * Shows a horizontal strip of numbered question tiles and lets a click on a tile select it and
 * raise SelectionChanged. Tiles before the selection are marked done, the selected one current,
 * and the rest not yet reached. The tiles are painted on pnlNumbers, which sits inside
 * pnlDisplayCont and is wider than it when the count overflows. In that case the control draws
 * left and right arrows in its side margins, and pressing one scrolls pnlNumbers five tiles at
 * once and again every 300 ms while held. NumberOfQuestions and OnResize recompute the layout
 * state (drawArrows, iLeftOffset, panel width), then PositionPanel2BasedOnSelectedQuestion places
 * the panel around the selection. SetArrows picks which prebuilt bitmap each arrow shows from the
 * panel position and the mouse.
 */
using System;
using System.Windows.Forms ;
using System.Drawing ;
using System.Drawing.Imaging ;
using System.Drawing.Drawing2D ;
using System.Timers;

using examlib.Usercontrols ;

namespace examlib.UserControls
{
	public class QNumberDisplay : System.Windows.Forms.UserControl
	{
		/// <summary>
		/// Size of one question tile; tile i spans x from i*48 to i*48+48 inside pnlNumbers and is
		/// drawn 8 px below the panel top.
		/// </summary>
		private readonly System.Drawing.Size numSize = new System.Drawing.Size(48,32) ;
		/// <summary>
		/// Horizontal position pnlNumbers takes when all tiles fit and are centred; zero when they
		/// overflow and the panel scrolls instead.
		/// </summary>
		private int iLeftOffset = 0 ;
		/// <summary>
		/// True when the tiles are wider than the container; then the arrows are painted and a
		/// press in a margin scrolls.
		/// </summary>
		private bool drawArrows = true ;
		private System.Drawing.Bitmap bmpDone ;
		private System.Drawing.Bitmap bmpCurrent ;
		private System.Drawing.Bitmap bmpNotYet ;
		private System.Drawing.Bitmap bmpLeftArrowDefault ;
		private System.Drawing.Bitmap bmpRightArrowDefault ;
		private System.Drawing.Bitmap bmpLeftArrowDisabled ;
		private System.Drawing.Bitmap bmpRightArrowDisabled ;
		private System.Drawing.Bitmap bmpLeftArrowHighlighted ;
		private System.Drawing.Bitmap bmpRightArrowHighlighted ;
		private System.Drawing.Bitmap bmpLeftArrowDown ;
		private System.Drawing.Bitmap bmpRightArrowDown ;
		/// <summary>
		/// Arrow images currently shown, each pointing at one of the prebuilt bitmaps above;
		/// SetArrows compares these references so it invalidates only when the choice changes.
		/// </summary>
		private System.Drawing.Bitmap bmpLeftArrow ;
		private System.Drawing.Bitmap bmpRightArrow ;
		/// <summary>
		/// System.Timers.Timer raises Elapsed on a thread-pool thread, which is why the tick
		/// handler goes through the marshalling in ThreadedpanelMove.
		/// </summary>
		private System.Timers.Timer panelMoveTimer = new System.Timers.Timer();
		private bool movingLeft = false ;
		private bool movingRight = false ;
		/// <summary>
		/// moving stays true until a scroll hits an end or the mouse is released or leaves; the
		/// direction flags are cleared only when the timer stops at an end.
		/// </summary>
		private bool moving = false ;

		/// <summary>
		/// Backing delegate for SelectionChanged; null while nobody subscribes, which the click
		/// handler checks before invoking.
		/// </summary>
		private System.EventHandler selectionChanged ;



		private System.Drawing.Font fnt = new System.Drawing.Font(FontFamily.GenericSansSerif, 16f) ;

		private int _NumberOfQuestions = 0 ;

		/// <summary>
		/// -1 means no question selected yet; only the SelectedQuestion setter and
		/// PositionPanel2BasedOnSelectedQuestion write it.
		/// </summary>
		private int _iSelectedQuestion = -1 ;
		private bool _bAllowNumberSelection = true ;

		private System.ComponentModel.IContainer components = null ;

		private DoubleBufferedPanel pnlDisplayCont;
		private DoubleBufferedPanel pnlNumbers;

		/// <summary>
		/// Parameterless delegate used to re-enter ThreadedpanelMove on the UI thread.
		/// </summary>
		private delegate void delPanelMove() ;

		public QNumberDisplay()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent() ;

			pnlNumbers.BackColor = examdata.Theme.ArrowBackColor ;
			pnlDisplayCont.BackColor = examdata.Theme.ArrowBackColor ;

			pnlNumbers.Paint += new PaintEventHandler(pnlNumbers_Paint) ;
			pnlNumbers.MouseUp += new System.Windows.Forms.MouseEventHandler(pnlNumbers_Up);


			// Before any count is known the numbers panel simply fills the container;
			// NumberOfQuestions later resizes it.
			pnlNumbers.Location = new Point(0,0) ;
			pnlNumbers.Size = pnlDisplayCont.Size ;

			// The arrow bitmaps take their size from pnlDisplayCont.Left and the control height at
			// this point (40 by 48 from the designer), so later resizing does not rescale them.
			CreateBitmaps() ;


			// The panel starts at Left 0, so there is nothing to scroll back to: the left arrow
			// starts disabled and the right one enabled.
			bmpLeftArrow = bmpLeftArrowDisabled ;
			bmpRightArrow = bmpRightArrowDefault ;

			Invalidate() ;
			pnlNumbers.Invalidate() ;

			// These handlers fire over the control's own surface, the margins either side of
			// pnlDisplayCont where the arrows are drawn, because the child panels take mouse
			// events over the middle.
			this.MouseMove += new MouseEventHandler(QNumberDisplay_MouseMove);
			this.MouseLeave += new EventHandler(QNumberDisplay_MouseLeave);
			this.MouseDown += new MouseEventHandler(QNumberDisplay_MouseDown);
			this.MouseUp += new MouseEventHandler(QNumberDisplay_MouseUp);


			// While the button is held, a further scroll step runs every 300 ms.
			panelMoveTimer.Interval = 300;
			panelMoveTimer.Elapsed+=new ElapsedEventHandler(panelMoveTimer_Tick);
			panelMoveTimer.AutoReset = true;
		}

		private void panelMoveTimer_Tick(object sender, ElapsedEventArgs e)
		{
			ThreadedpanelMove() ;
		}

		/// <summary>
		/// Moves pnlNumbers one step of five tiles (5 * 48 = 240 px) in the current direction and
		/// clamps at the ends. Called from the timer thread it reposts itself with BeginInvoke and
		/// returns, so the panels are only touched on the UI thread.
		/// </summary>
		private void ThreadedpanelMove()
		{
			if (pnlNumbers.InvokeRequired == true)
				BeginInvoke(new delPanelMove(this.ThreadedpanelMove), null) ;
			else
			{
				Size szTileSize = numSize ;
				int iMoveDistance = szTileSize.Width * 5;

				// Scrolling left reveals lower numbers by moving the panel right; once Left passes
				// 0 it is pinned there and scrolling stops.
				if (movingLeft == true)
				{
					pnlNumbers.Left += iMoveDistance ;
					if (pnlNumbers.Left > 0)
					{
						pnlNumbers.Left = 0;
						moving = false ;
					}
				}
				// Example with 30 questions and a 1200 px container: the panel is 1440 wide; from
				// Left 0 one step gives -240 (Right 1200, not short), the next -480 (Right 960),
				// clamped back to 1200 - 1440 = -240, ending the move.
				if (movingRight == true)
				{
					pnlNumbers.Left -= iMoveDistance ;
					if (pnlNumbers.Right < pnlDisplayCont.Width)
					{
						pnlNumbers.Left = pnlDisplayCont.Width - pnlNumbers.Width ;
						moving = false ;
					}
				}
				pnlNumbers.Invalidate() ;

				// Reaching an end stops the timer and clears both direction flags so a later tick
				// cannot move again.
				if (moving == false)
				{
					panelMoveTimer.Stop() ;
					movingRight = false ;
					movingLeft = false ;
				}
			}
		}

		/// <summary>
		/// Releasing the button stops repeated scrolling but keeps the direction flags; the next
		/// press sets them afresh.
		/// </summary>
		private void QNumberDisplay_MouseUp(object sender, MouseEventArgs e)
		{

			moving = false ;
			panelMoveTimer.Stop() ;
			SetArrows(e.Location, false, false) ;
		}

		/// <summary>
		/// A press in the left half scrolls left, in the right half right; the first step runs at
		/// once and the timer repeats it. A press exactly at the midpoint changes neither direction
		/// flag.
		/// </summary>
		private void QNumberDisplay_MouseDown(object sender, MouseEventArgs e)
		{
			if (drawArrows == true)
			{
				System.Drawing.Point p = this.PointToClient(Control.MousePosition) ;
				if (p.X < this.Width/2)
				{
					movingLeft = true ;
					movingRight = false ;
				}
				else if (p.X > this.Width/2)
				{
					movingRight = true ;
					movingLeft = false ;
				}
				moving = true ;
				ThreadedpanelMove() ;
				panelMoveTimer.Start() ;
			}
			// Shows the pressed arrow image while the left button is down.
			SetArrows(e.Location, false, e.Button == MouseButtons.Left) ;
		}

		/// <summary>
		/// Leaving the control ends any scroll and returns both arrows to their default or disabled
		/// look regardless of position.
		/// </summary>
		private void QNumberDisplay_MouseLeave(object sender, EventArgs e)
		{
			moving = false ;
			panelMoveTimer.Stop() ;
			SetArrows(Point.Empty, true, false) ;
		}

		private void QNumberDisplay_MouseMove(object sender, MouseEventArgs e)
		{

			SetArrows(e.Location, false, e.Button == MouseButtons.Left) ;


		}

		/// <summary>
		/// Chooses each arrow's image: disabled when the panel cannot move further that way,
		/// otherwise pressed or highlighted when the mouse is over that margin, else default.
		/// Passing bIgnoreMousePosition true forces the non-hover choice. Each branch invalidates
		/// only if the image actually changes.
		/// </summary>
		private void SetArrows(System.Drawing.Point ptMouse, bool bIgnoreMousePosition, bool bMouseDown)
		{


			// The left margin is x below pnlDisplayCont.Left (40 by default); the left arrow is
			// live whenever the panel is scrolled away from 0.
			if (ptMouse.X < pnlDisplayCont.Left && bIgnoreMousePosition == false)
			{
				if (pnlNumbers.Left != 0)
				{
					if (bMouseDown == true )
					{
						if (bmpLeftArrow != bmpLeftArrowDown)
						{
							bmpLeftArrow = bmpLeftArrowDown ;
							Invalidate() ;
						}
					}
					else
					{
						if (bmpLeftArrow != bmpLeftArrowHighlighted)
						{
							bmpLeftArrow = bmpLeftArrowHighlighted ;
							Invalidate() ;
						}
					}
				}
				else
				{
					if (bmpLeftArrow != bmpLeftArrowDisabled)
					{
						bmpLeftArrow = bmpLeftArrowDisabled ;
						Invalidate() ;
					}
				}
			}
			else
			{
				if (pnlNumbers.Left != 0)
				{
					if (bmpLeftArrow != bmpLeftArrowDefault)
					{
						bmpLeftArrow = bmpLeftArrowDefault ;
						Invalidate() ;
					}
				}
				else
				{
					if (bmpLeftArrow != bmpLeftArrowDisabled)
					{
						bmpLeftArrow = bmpLeftArrowDisabled ;
						Invalidate() ;
					}
				}
			}

			// The right margin is x beyond pnlDisplayCont.Right; the right arrow is live while the
			// panel's right edge is more than 2 px past the container width.
			if (ptMouse.X > pnlDisplayCont.Right && bIgnoreMousePosition == false)
			{
				if (pnlNumbers.Right > pnlDisplayCont.Width + 2)
				{
					if (bMouseDown == true )
					{
						if (bmpRightArrow != bmpRightArrowDown)
						{
							bmpRightArrow = bmpRightArrowDown ;
							Invalidate() ;
						}
					}
					else
					{
						if (bmpRightArrow != bmpRightArrowHighlighted)
						{
							bmpRightArrow = bmpRightArrowHighlighted ;
							Invalidate() ;
						}
					}
				}
				else
				{
					if (bmpRightArrow != bmpRightArrowDisabled)
					{
						bmpRightArrow = bmpRightArrowDisabled ;
						Invalidate() ;
					}
				}
			}
			else
			{
				if (pnlNumbers.Right > pnlDisplayCont.Width + 2)
				{
					if (bmpRightArrow != bmpRightArrowDefault)
					{
						bmpRightArrow = bmpRightArrowDefault ;
						Invalidate() ;
					}
				}
				else
				{
					if (bmpRightArrow != bmpRightArrowDisabled)
					{
						bmpRightArrow = bmpRightArrowDisabled ;
						Invalidate() ;
					}
								
				}
			}
		}

		/// <summary>
		/// Causes position of panel2 thats shows the numbers to update
		/// </summary>
		/// <param name="e"></param>
		protected override void OnResize(EventArgs e)
		{
			base.OnResize (e);
			// The container keeps a margin equal to its own X offset on both sides, e.g. 1280 -
			// 2*40 = 1200.
			pnlDisplayCont.Width = this.Width - (pnlDisplayCont.Location.X*2) ;
			// When tiles overflow, arrows appear and the panel scrolls; otherwise tiles are
			// centred: 10 questions in 1200 px give an offset of 600 - 480/2 = 360.
			if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
			{
				drawArrows =  true ;
				pnlNumbers.Width = NumberOfQuestions * numSize.Width ;
				iLeftOffset = 0 ;
			}
			else
			{
				drawArrows =  false ;
				pnlNumbers.Width = pnlDisplayCont.Width ;
				iLeftOffset = pnlDisplayCont.Size.Width/2 - _NumberOfQuestions * numSize.Width/2 ;
			}
			// Whichever branch ran, the panel ends up exactly NumberOfQuestions * 48 wide, which
			// the clamping and click hit test rely on.
			pnlNumbers.Width = NumberOfQuestions * numSize.Width ;
			// Re-places the panel around the current selection so the new width does not leave it
			// off screen.
			PositionPanel2BasedOnSelectedQuestion(_iSelectedQuestion) ;

			Invalidate() ;
		}

		/// <summary>
		/// Converts the release point to pnlDisplayCont coordinates, subtracts the panel's scroll
		/// offset and divides by the tile width; e.g. panel Left -240 and a click at container x
		/// 100 give 340 / 48 = index 7, question 8. Does nothing when selection is turned off.
		/// </summary>
		private void pnlNumbers_Up(object sender, System.EventArgs e)
		{
			if (_bAllowNumberSelection == true)
			{
				System.Drawing.Point ptParent = pnlDisplayCont.PointToClient ( Control.MousePosition ) ;

				int iix = ptParent.X - pnlNumbers.Location.X  ;
				int idx = iix/numSize.Width ;

				// Selection, repositioning and repaint happen before subscribers are told, so
				// handlers reading SelectedQuestion see the new value.
				PositionPanel2BasedOnSelectedQuestion(idx) ;

				if (selectionChanged != null)
					selectionChanged(this, new EventArgs()) ;

			}
		}

		/// <summary>
		/// Records ix as the selection and scrolls so that tile's left edge sits at the container's
		/// midpoint, clamped so the panel never shows empty space at either end. It relies on
		/// drawArrows as last set by OnResize or NumberOfQuestions.
		/// </summary>
		private void PositionPanel2BasedOnSelectedQuestion(int ix)
		{
			_iSelectedQuestion = ix ;

			Rectangle rcTarget = GetItemRectFromidx(ix) ;
			pnlNumbers.Width = NumberOfQuestions * numSize.Width ;
			if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
				iLeftOffset = 0 ;
			else
				iLeftOffset = pnlDisplayCont.Size.Width/2 - _NumberOfQuestions * numSize.Width/2 ;

			if (drawArrows == true)
			{
				// Example with 30 tiles in 1200 px: index 20 (x 960) gives Left 600 - 960 = -360,
				// whose Right 1080 is short of 1200, so it becomes -240; index 5 gives 360,
				// clamped to 0.
				pnlNumbers.Left = iLeftOffset - rcTarget.X + (pnlDisplayCont.Size.Width/2);
				if (pnlNumbers.Left > 0)
					pnlNumbers.Left = 0 ;
				if (pnlNumbers.Right < pnlDisplayCont.Width)
					pnlNumbers.Left = pnlDisplayCont.Width - pnlNumbers.Width ;
			}
			else
				pnlNumbers.Left = iLeftOffset ;

			pnlNumbers.Invalidate() ;
			// Refreshes the arrows from the new position without regard to the mouse.
			SetArrows(Point.Empty, true, false);
		}

		/// <summary>
		/// Tile rectangle in pnlNumbers coordinates, matching the rectangle the paint handler draws
		/// at.
		/// </summary>
		private Rectangle GetItemRectFromidx(int idx)
		{ 
			return new Rectangle(  (idx * numSize.Width), 8, numSize.Width, numSize.Height) ;
		}

		/// <summary>
		/// Custom accessors over the selectionChanged field; handlers receive this control and
		/// empty EventArgs after a tile click.
		/// </summary>
		public event EventHandler SelectionChanged
		{
			add
			{
				selectionChanged += value ;
			}
			remove
			{
				selectionChanged -= value ;
			}
		}

		/// <summary>
		/// Cheap culling test: a tile is drawn if its position in container terms lies within 100
		/// px beyond either side of the primary screen's width, not the control's. E.g. with panel
		/// Left -2400, tile 10 sits at -1920 and is skipped.
		/// </summary>
		private bool IsItemOnScreen(int idx)
		{
			Rectangle rc = GetItemRectFromidx(idx) ;
			int ix = rc.Location.X ;
			if (ix + pnlNumbers.Location.X > -100 && ix + pnlNumbers.Location.X < Screen.PrimaryScreen.Bounds.Width + 100)
				return true ;
			return false ;
		}

		private void pnlNumbers_Paint(object sender, PaintEventArgs e)
		{
			e.Graphics.Clear(examdata.Theme.ArrowBackColor) ;
			if (NumberOfQuestions > 0)
			{
				for (int ix = 0 ; ix < NumberOfQuestions ; ix++)
				{
					if (IsItemOnScreen(ix) == true)
					{
						string s = string.Format("{0}", ix+1) ;
						SizeF sz = e.Graphics.MeasureString(s, fnt);
						// Centres the label in the tile: x = 48*ix + 24 - text width/2, y = 8 + 16
						// - text height/2.
						PointF pt = new PointF((numSize.Width * ix) + numSize.Width/2-sz.Width/2, 8 + numSize.Height/2-sz.Height/2);

						Rectangle rc = new Rectangle(numSize.Width * ix,8,numSize.Width,numSize.Height) ;

						// With no selection (-1), no index is below or equal to it, so every tile
						// is drawn as not yet reached.
						if (ix < _iSelectedQuestion)
						{
							using (Brush b = new SolidBrush(examdata.Theme.DarkBackColour))
							{
								e.Graphics.DrawImageUnscaled(bmpDone, rc.Location) ;
								e.Graphics.DrawString( s, fnt, b, pt) ;
							}
						}
						else if (ix == _iSelectedQuestion)
						{
							e.Graphics.DrawImageUnscaled(bmpCurrent, rc.Location) ;
							using (Brush b = new SolidBrush(examdata.Theme.NavigationBrush))
							{
								e.Graphics.DrawString( s, fnt, b, pt) ;

							}
						}
						else
						{
							using (Brush b = new SolidBrush(examdata.Theme.ForeColour))
							{
								e.Graphics.DrawImageUnscaled(bmpNotYet, rc.Location) ;
								e.Graphics.DrawString( s, fnt, b, pt) ;
							}
						}
					}
				}
			}
		} 

		// public properties
		/// <summary>
		/// Sets/retreives the numbe of questions currently available
		/// </summary>
		public int NumberOfQuestions
		{
			get
			{
				return(_NumberOfQuestions) ;
			}
			set
			{
				// Same layout steps as OnResize, then repositions; with no prior selection this
				// selects index 0, so setting a count makes question 1 current. A selection at or
				// beyond the new count is kept as it is.
				_NumberOfQuestions = value ;
				pnlDisplayCont.Width = this.Width - (pnlDisplayCont.Location.X*2) ;
				if (NumberOfQuestions * numSize.Width > pnlDisplayCont.Width)
				{
					drawArrows =  true ;
					pnlNumbers.Width = NumberOfQuestions * numSize.Width ;
					iLeftOffset = 0 ;
				}
				else
				{
					drawArrows =  false ;
					pnlNumbers.Width = pnlDisplayCont.Width ;
					iLeftOffset = pnlDisplayCont.Size.Width/2 - _NumberOfQuestions * numSize.Width/2 ;
				}
				pnlNumbers.Width = NumberOfQuestions * numSize.Width ;
				if (_iSelectedQuestion > -1)
					PositionPanel2BasedOnSelectedQuestion(_iSelectedQuestion) ;
				else
					PositionPanel2BasedOnSelectedQuestion(0) ;
				Invalidate() ;
			}
		}

		/// <summary>
		/// Sets/retreives the currently selected question number
		/// </summary>
		public int SelectedQuestion
		{
			get
			{
				return(_iSelectedQuestion) ;
			}
			set
			{
				// The guard tests the incoming value. A value outside the question range changes
				// nothing. Setting the same value again does nothing, and SelectionChanged is never
				// raised from here.
				if ((value >= 0) && (value < NumberOfQuestions)
					&& (_iSelectedQuestion != value))
				{
					_iSelectedQuestion = value ;
					PositionPanel2BasedOnSelectedQuestion(_iSelectedQuestion) ;
					pnlNumbers.Invalidate() ;
					SetArrows(Point.Empty, true, false) ;
				}
			}
		}
		/// <summary>
		/// Sets/gets whether question navigation is allowed
		/// </summary>
		public bool bAllowNumberSelection
		{
			get
			{
				return _bAllowNumberSelection ;
			}
			set
			{
				// Only gates tile clicks; scrolling with the arrows still works when false.
				_bAllowNumberSelection = value ;
			}
		}

		/// <summary>
		/// Only the margins are painted here, since the tiles belong to pnlNumbers; the right arrow
		/// starts at the container's right edge.
		/// </summary>
		protected override void OnPaint( PaintEventArgs e )
		{
			e.Graphics.Clear(examdata.Theme.ArrowBackColor) ;

			if (drawArrows == true)
			{
				e.Graphics.DrawImageUnscaled(bmpLeftArrow, 0,0) ;
				e.Graphics.DrawImageUnscaled(bmpRightArrow, pnlDisplayCont.Right, 0) ;
			}

		}

		/// <summary>
		/// Builds every image once: three tile backgrounds on a rounded button path inset 1 px from
		/// each side, and four images per arrow direction from the same icon path in default,
		/// disabled, highlighted and pressed styles.
		/// </summary>
		private void CreateBitmaps()
		{
			bmpDone = new System.Drawing.Bitmap(numSize.Width, numSize.Height);
			bmpCurrent = new System.Drawing.Bitmap(numSize.Width, numSize.Height);
			bmpNotYet = new System.Drawing.Bitmap(numSize.Width, numSize.Height);

			using (GraphicsPath gp = DrawingUtils.CreateButtonPath(new Rectangle(1,0,numSize.Width-2,numSize.Height), examdata.Theme.ButtonCornerRadius, examdata.Theme.circular))
			{
				using (Graphics gr = Graphics.FromImage(bmpDone))
				{
					gr.Clear(examdata.Theme.ArrowBackColor) ;
					DrawingUtils.Drawbck(gr, examdata.Theme.QNumDoneBackColor, examdata.Theme.QNumDoneBackColorDark, gp) ;
				}

				using (Graphics gr = Graphics.FromImage(bmpCurrent))
				{
					gr.Clear(examdata.Theme.ArrowBackColor) ;
					DrawingUtils.Drawbck(gr, examdata.Theme.ArrowForeColor, examdata.Theme.ArrowForeColorDark, gp);
				}
				using (Graphics gr = Graphics.FromImage(bmpNotYet))
				{
					gr.Clear(examdata.Theme.ArrowBackColor) ;
					DrawingUtils.Drawbck(gr, examdata.Theme.DarkBackColour, examdata.Theme.VDarkBackColour, gp);
				}
			}

			bmpLeftArrowDefault = new Bitmap(pnlDisplayCont.Left,this.Height);
			bmpRightArrowDefault = new Bitmap(pnlDisplayCont.Left,this.Height);

			using (Graphics g = Graphics.FromImage(bmpLeftArrowDefault))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, false) ;
				}

			}


			using (Graphics g = Graphics.FromImage(bmpRightArrowDefault))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, false) ;
				}

			}

			// Every other arrow image copies the left default image's size.
			bmpLeftArrowDisabled = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);

			using (Graphics g = Graphics.FromImage(bmpLeftArrowDisabled))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowDisabledColor, false) ;
				}
			}

			bmpRightArrowDisabled = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);

			using (Graphics g = Graphics.FromImage(bmpRightArrowDisabled))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowDisabledColor, false) ;
				}
			}

			bmpLeftArrowHighlighted = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
			using (Graphics g = Graphics.FromImage(bmpLeftArrowHighlighted))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, true) ;
				}
			}

			bmpRightArrowHighlighted = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
			using (Graphics g = Graphics.FromImage(bmpRightArrowHighlighted))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, true) ;
				}
			}

			// The pressed images use the same colour and border as the highlighted ones.
			bmpLeftArrowDown = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
			using (Graphics g = Graphics.FromImage(bmpLeftArrowDown))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointLEFT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, true) ;
				}
			}

			bmpRightArrowDown = new Bitmap(bmpLeftArrowDefault.Width, bmpLeftArrowDefault.Height);
			using (Graphics g = Graphics.FromImage(bmpRightArrowDown))
			{
				g.Clear(examdata.Theme.ArrowBackColor) ;
				using (GraphicsPath p = DrawingUtils.getPathForIcon(DrawingUtils.IconType.PointRIGHT, new Rectangle(0,0,pnlDisplayCont.Left,this.Height)))
				{
					DrawArrow(g, p, examdata.Theme.ArrowForeColor, true) ;
				}
			}

		}

		/// <summary>
		/// Fills the arrow path with anti-aliasing: for a circular theme a path gradient from c at
		/// the centre to translucent grey (alpha 64) at the edge, otherwise solid c; bDrawBorder
		/// adds a 2 px outline in the theme's border colour.
		/// </summary>
		private void DrawArrow(System.Drawing.Graphics g, System.Drawing.Drawing2D.GraphicsPath path, Color c, bool bDrawBorder)
		{
			g.SmoothingMode = SmoothingMode.AntiAlias ;

			if (examdata.Theme.circular == true)
			{
				using (PathGradientBrush adjbrush =  new PathGradientBrush(path.PathPoints, WrapMode.Clamp))
				{
					adjbrush.CenterColor = c ;
					Color[] colors = {Color.FromArgb(64, 80, 80, 80)} ;
					adjbrush.SurroundColors = colors ;
					g.FillPath(adjbrush, path) ;
				}
			}
			else
			{
				using (Brush b = new SolidBrush(c))
				{
					g.FillPath(b, path);
				}
			}
			if (bDrawBorder == true)
			{
				using (System.Drawing.Pen p = new System.Drawing.Pen(examdata.Theme.ArrowBorderColor,2))
				{
					g.DrawPath(p, path) ;
				}
			}



		}


		/// <summary>
		/// Fills the ellipse inscribed in rect with a gradient from colForegrnd at its centre to
		/// colBackgrnd at its edge.
		/// </summary>
		private void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, Rectangle rect)
		{
			using (GraphicsPath gp = new GraphicsPath())
			{
				gp.AddEllipse(rect) ;
				using (PathGradientBrush pgb = new PathGradientBrush(gp))
				{
					pgb.CenterColor = colForegrnd ;
					Color[] colors = {colBackgrnd} ;
					pgb.SurroundColors = colors ;
					g.FillEllipse(pgb, rect) ;
				}
			}
		}
		#region Component Designer generated code
		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if (components != null) 
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.pnlDisplayCont = new examlib.Usercontrols.DoubleBufferedPanel();
			this.pnlNumbers = new examlib.Usercontrols.DoubleBufferedPanel();
			this.pnlDisplayCont.SuspendLayout();
			this.SuspendLayout();
			// 
			// panel1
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
			// panel2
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
		#endregion

	}
}
