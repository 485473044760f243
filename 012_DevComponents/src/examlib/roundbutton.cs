/*
 * Custom-painted round or rounded button that shows an optional image above its Text. It follows
 * the same scheme as the navigation button: two cached background bitmaps, normal and highlighted,
 * are built on the first paint after construction or resize and cleared by OnResize. Mouse events
 * only invalidate, so OnPaint can judge hover from the cursor position. Unlike the cached
 * backgrounds, Icon and Text are drawn fresh on every paint.
 */
using System; 
using System.ComponentModel; 
using System.Drawing; 
using System.Windows.Forms; 
using examlib.Usercontrols; 

namespace examlib
{
	public class RoundButton : UserControl
	{
		/// <summary>
		/// Drawn centred in the area above the label on each paint. It may be null, in which case
		/// no image is drawn.
		/// </summary>
		private Image _icon;
	public RoundButton()
		{
		this.DoubleBuffered = true;
		InitializeComponent();
	  this.MouseEnter += StartButton_MouseEnter;
	  this.MouseLeave += StartButton_MouseLeave;
	  this.MouseMove += StartButton_MouseMove;
		}

	private void StartButton_MouseMove(object sender, MouseEventArgs e)
	{
		Invalidate();
	}

	private void StartButton_MouseLeave(object sender, EventArgs e)
	{
		Invalidate();
	}

	private void StartButton_MouseEnter(object sender, EventArgs e)
	{
		Invalidate();
	}

	private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
	private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
	private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
	private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
	private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);
	private Bitmap bmpCache;
	private Bitmap bmpCachehighlight;

	/// <summary>
	/// The setter does not repaint, so a new image shows on the next paint.
	/// </summary>
	public Image Icon
	{
		get
		{
			return _icon;
		}
		 set
		{
			_icon = value;
		}
	}
	/// <summary>
	/// The old caches match the previous size, so they are dropped and rebuilt by the next OnPaint.
	/// </summary>
	protected override void OnResize(EventArgs e)
	{
		if (bmpCache != null) bmpCache.Dispose();
		if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
		bmpCache = null;
		bmpCachehighlight = null;
		base.OnResize(e);
	}

	protected override void OnPaint(PaintEventArgs e)
	{
		string btnText = Text;

		SizeF szBtnText = SizeF.Empty;

		if (btnText != null)
		{
			// The label is measured and drawn with the control's own Font.
			szBtnText = e.Graphics.MeasureString(btnText, this.Font);
		}

		var iconRect = new Rectangle(0, 0, Width, (int)(Height - szBtnText.Height));

		using (var path = DrawingUtils.CreateButtonPath(iconRect, examdata.Theme.ButtonCornerRadius, examdata.Theme.circular))
		{
			Point btnLocation = PointToClient(Control.MousePosition);
			MouseButtons mBtns = Control.MouseButtons;
			Rectangle visiblediv = new Rectangle(0, 0, Width, Height);

			bool mouseIntersects = visiblediv.IntersectsWith(new Rectangle(btnLocation, new Size(1, 1)));

			try
			{
				// Only backgrounds are cached here, so both bitmaps depend on nothing but the size
				// and the theme path.
				if (bmpCache == null)
				{


						bmpCache = new Bitmap(Width, Height);
						using (Graphics buttonGraphics = Graphics.FromImage(bmpCache))
						{
							DrawingUtils.Drawbck(buttonGraphics, half_trans_grey, threequarterstransblack, path);

						}
						bmpCachehighlight = new Bitmap(Width, Height);
						using (Graphics buttonGraphics = Graphics.FromImage(bmpCachehighlight))
						{
							DrawingUtils.Drawbck(buttonGraphics, transdarkgrey, threequarterstransblack, path);
						}
				}
			}
			catch (Exception ex)
			{
				utils.Log.LogMessage("Exam.client.roundbutton", utils.LogLevel.WARNING, "NavigationButton: Exception OnPaint() {0}", ex.ToString());
			}


			// Hover uses the highlight colour and cache; otherwise the no-highlight colour and the
			// normal cache are used. There is no per-type colour.
			Brush btnBrush = new SolidBrush(examdata.Theme.NavigationButtonColourNoHightlight);
			try
			{
				if (this.Enabled == true)
				{
					if (mouseIntersects == true)
					{
						btnBrush = new SolidBrush(examdata.Theme.NavigationButtonColourHighlight);
						
						e.Graphics.FillPath(btnBrush, path);
						e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0);
					}
					else
					{
					
						e.Graphics.FillPath(btnBrush, path);
						e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
					}
				}
				else
				{
					// A disabled button gets a white fill under the normal cache.
					btnBrush = Brushes.White;
					e.Graphics.FillPath(btnBrush, path);
					e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
				}

				if (_icon != null)
				{
					// Centres the image in the icon area: Width 80 and a 32-pixel-wide image give
					// x 24, and an area 60 high with a 32-pixel-high image gives y 14.
					e.Graphics.DrawImage(_icon, ((Width / 2) - (_icon.Width / 2)), (iconRect.Height / 2)-(_icon.Height / 2));
				}
			}
			catch (Exception ex)
			{
				utils.Log.LogMessage("exam.client.roundbutton", utils.LogLevel.WARNING, "NavigationButton: Exception OnPaint() {0}", ex.ToString());
			}

			btnBrush = null;
		}

		if (btnText != null)
		{
			using (Brush textBrush = new SolidBrush(examdata.Theme.ForeColour))
			{
				// The label sits centred in the strip under the icon area, whose height equals the
				// measured text height.
				e.Graphics.DrawString(btnText, this.Font, textBrush, new PointF((this.Width / 2 - szBtnText.Width / 2), Height - szBtnText.Height));
			}
		}

	}
		private System.ComponentModel.IContainer components = null;

			// Clean up any resources being used.
		protected override void Dispose(bool disposing)
	{
		if ((disposing && (components != null))) {
			components.Dispose();
		}
		// The cache bitmaps are released only on explicit disposal.
		if (disposing) {
			if (bmpCache != null) bmpCache.Dispose();
			if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
		}
		base.Dispose(disposing);
	}

		#region Component Designer generated code

			// NOTE: The following procedure is required by the Component Designer
		// It can be modified using the Component Designer.  
		// Do not modify it using the code editor.
		private void InitializeComponent()
	{
		this.components = new System.ComponentModel.Container();
		this.SuspendLayout();
		// 
		// NavigationButton
		// 
		this.AutoScaleDimensions = new System.Drawing.SizeF(6.0F, 13.0F);
		this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
		this.ClientSize = new System.Drawing.Size(625, 396);
		this.Name = "NavigationButton";
		this.ResumeLayout(false);
	}
		#endregion
	}
}
