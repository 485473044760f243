/*
 * Custom-painted navigation button whose ButtonType picks an icon, drawn above the type's name as
 * a label. The background and icon are rendered into two cached bitmaps, normal and highlighted,
 * on the first paint after construction or after a resize. OnResize discards both bitmaps so the
 * next OnPaint rebuilds them at the new size. Mouse enter, leave and move only invalidate; OnPaint
 * decides hover from the current cursor position, fills the themed path and overlays the matching
 * cache. Dispose releases both bitmaps.
 */
using System; 
using System.ComponentModel; 
using System.Drawing; 
using System.Drawing.Drawing2D; 
using System.Windows.Forms; 
using examlib.Usercontrols; 

namespace examlib
{
	public class NavigationButton : UserControl
	{
	public NavigationButton()
		{
		InitializeComponent();
		this.DoubleBuffered = true;
		// Reading Handle makes the control create its window handle now, during construction.
		this.Handle.GetType();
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

	/// <summary>
	/// Set through ButtonFunction. It is read when the caches are built, and on every paint for the
	/// label and the Finish colours.
	/// </summary>
	private ButtonType _btnFunction;

	/// <summary>
	/// Alpha is 0 here and in transdarkgrey, so both are fully transparent. The other three colours
	/// use alpha 192 or 128.
	/// </summary>
	private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
	private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
	private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
	private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
	private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);
	/// <summary>
	/// Background-plus-icon images at control size. Both are null until the first paint and again
	/// after each resize.
	/// </summary>
	private Bitmap bmpCache;
	private Bitmap bmpCachehighlight;
	public enum ButtonType
	{
		None,
		Begin,
		Prev,
		Next,
		Finish,
		Video,
		File,
		Audio
	}

	/// <summary>
	/// Setting this does not clear the caches, so the icon shown is the one for the value in force
	/// when they were last built.
	/// </summary>
	public ButtonType ButtonFunction
	{
		get
		{
			return _btnFunction;
		}
		 set
		{
			_btnFunction = value;
		}
	}
	/// <summary>
	/// Drops the cached images, because they are sized to the old Width and Height.
	/// </summary>
	protected override void OnResize(EventArgs e)
	{
		if (bmpCache != null) bmpCache.Dispose();
		if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
		bmpCache = null;
		bmpCachehighlight = null;
		base.OnResize(e);
	}

	/// <summary>
	/// Fixed 14-point label font, used instead of the control's Font for both measuring and
	/// drawing.
	/// </summary>
	Font fnt = new Font(FontFamily.GenericSansSerif, 14.0F);
	protected override void OnPaint(PaintEventArgs e)
	{
		string btnText = ButtonFunction.ToString();

		SizeF szBtnText = SizeF.Empty;

		if (btnText != null)
		{
			szBtnText = e.Graphics.MeasureString(btnText, fnt);
		}

		// The icon area is the height left above the label: Height 100 with a 22-pixel label gives
		// 0, 0, Width, 78.
		var iconRect = new Rectangle(0, 0, Width, (int)(Height - szBtnText.Height));

		using (var path = DrawingUtils.CreateButtonPath(iconRect, examdata.Theme.ButtonCornerRadius, examdata.Theme.circular))
		{
			Point btnLocation = PointToClient(Control.MousePosition);
			MouseButtons mBtns = Control.MouseButtons;
			Rectangle visiblediv = new Rectangle(0, 0, Width, Height);

			// The cursor counts as over the button when its client x is in 0..Width-1 and its y in
			// 0..Height-1. With Width 90, an x of 90 is outside.
			bool mouseIntersects = visiblediv.IntersectsWith(new Rectangle(btnLocation, new Size(1, 1)));

			try
			{
				// Both caches are built together, so this one null check covers both.
				if (bmpCache == null)
				{
					DrawingUtils.IconType icon = DrawingUtils.IconType.None;

					switch (_btnFunction)
					{
						case ButtonType.None:
							icon = DrawingUtils.IconType.None;
							break;
						case ButtonType.Begin:
							 icon = DrawingUtils.IconType.PointLEFT;
							break;
						case ButtonType.Prev:
							 icon = DrawingUtils.IconType.PointLEFT;
							break;
						case ButtonType.Next:
							 icon = DrawingUtils.IconType.PointRIGHT;
							break;
						case ButtonType.Finish:
							 icon = DrawingUtils.IconType.Tick;
							break;
						case ButtonType.Video:
							 icon = DrawingUtils.IconType.Video;
							break;
						case ButtonType.File:
							 icon = DrawingUtils.IconType.File;
							break;
						case ButtonType.Audio:
							 icon = DrawingUtils.IconType.Audio;
							break;
					}

						// The normal cache gets the background drawn by Drawbck with the normal
						// colours, then the icon.
						bmpCache = new Bitmap(Width, Height);
						using (Graphics buttonGraphics = Graphics.FromImage(bmpCache))
						{
							DrawingUtils.Drawbck(buttonGraphics, half_trans_grey, threequarterstransblack, path);
							if (icon == DrawingUtils.IconType.None)
							{

							}
							else if (icon == DrawingUtils.IconType.Tick || icon == DrawingUtils.IconType.Video || icon == DrawingUtils.IconType.Audio || icon == DrawingUtils.IconType.File)
							{
								using (GraphicsPath iconPath = DrawingUtils.getPathForIcon(icon, new Rectangle(Width, (int)(Height - szBtnText.Height), Width, (int)(Height - szBtnText.Height))))
								{
									buttonGraphics.FillPath(Brushes.Yellow, iconPath);
								}
							}
							else
							{
								// Arrow icons sit in the middle third of the icon area. Width 90
								// with a 78-pixel area gives a box at 30, 26 sized 30 by 26.
								using (GraphicsPath iconPath = DrawingUtils.getPathForIcon(icon, new Rectangle(Width / 3, ((int)(Height - szBtnText.Height)) / 3, Width / 3, (Height - (int)szBtnText.Height) / 3)))
								{
									using (System.Drawing.Drawing2D.PathGradientBrush pthGrBrush = new System.Drawing.Drawing2D.PathGradientBrush(iconPath))
									{
										pthGrBrush.CenterColor = halftranslightgrey;
										Color[] colors = { halftransdarkgrey };
										pthGrBrush.SurroundColors = colors;
										using (Brush iconBrush = new SolidBrush(examdata.Theme.NavigationBrush))
										{
											buttonGraphics.FillPath(iconBrush, iconPath);
										}

										using (Pen iconBrush = new Pen(Color.Black, 2))
										{
											buttonGraphics.DrawPath(iconBrush, iconPath);
										}
									}
								}

								// Begin adds a vertical line on the box's left side, from y 26 to
								// 52 in the same example. This line is the only visual difference
								// from Prev, which shares the left arrow.
								if (ButtonFunction == ButtonType.Begin)
								{
									using (Pen iconBrush = new Pen(Color.Black, 2))
									{
										buttonGraphics.DrawLine(iconBrush, Width / 3, (int)(Height - szBtnText.Height) / 3, Width / 3, 2 * (int)(Height - szBtnText.Height) / 3);
									}
								}
							}
						}
						// The highlight cache repeats the same steps, using the transdarkgrey
						// background and black instead of yellow for the filled icons.
						bmpCachehighlight = new Bitmap(Width, Height);
						using (Graphics buttonGraphics = Graphics.FromImage(bmpCachehighlight))
						{
							DrawingUtils.Drawbck(buttonGraphics, transdarkgrey, threequarterstransblack, path);
							if (icon == DrawingUtils.IconType.None)
							{

							}
							else if (icon == DrawingUtils.IconType.Tick || icon == DrawingUtils.IconType.Video || icon == DrawingUtils.IconType.Audio || icon == DrawingUtils.IconType.File)
							{
								using (GraphicsPath iconPath = DrawingUtils.getPathForIcon(icon, new Rectangle(Width, (int)(Height - szBtnText.Height), Width, (int)(Height - szBtnText.Height))))
								{
									buttonGraphics.FillPath(Brushes.Black, iconPath);
								}
							}
							else
							{
								using (GraphicsPath iconPath = DrawingUtils.getPathForIcon(icon, new Rectangle(Width / 3, ((int)(Height - szBtnText.Height)) / 3, Width / 3, (int)(Height - szBtnText.Height) / 3)))
								{
									using (System.Drawing.Drawing2D.PathGradientBrush pthGrBrush = new System.Drawing.Drawing2D.PathGradientBrush(iconPath))
									{
										pthGrBrush.CenterColor = halftranslightgrey;
										Color[] colors = { halftransdarkgrey };
										pthGrBrush.SurroundColors = colors;
										using (Brush iconBrush = new SolidBrush(examdata.Theme.NavigationBrush))
										{
											buttonGraphics.FillPath(iconBrush, iconPath);
										}

										using (Pen iconBrush = new Pen(Color.Black, 2))
										{
											buttonGraphics.DrawPath(iconBrush, iconPath);
										}
									}
								}

								if (ButtonFunction == ButtonType.Begin)
								{
									using (Pen iconBrush = new Pen(Color.Black, 2))
									{
										buttonGraphics.DrawLine(iconBrush, Width / 3, (int)(Height - szBtnText.Height) / 3, Width / 3, 2 * (int)(Height - szBtnText.Height) / 3);
									}
								}
							}
						}
				}
			}
			catch (Exception ex)
			{
				// A failure while building the caches is logged and painting continues. A cache
				// left null then makes the drawing below throw, and that error is logged by the
				// second handler.
				utils.Log.LogMessage("exam.client.navbutton", utils.LogLevel.WARNING, "NavigationButton: Exception OnPaint() {0}", ex.ToString());
			}


			// Default fill for an enabled, unhovered button of any type except Finish.
			Brush btnBrush = new SolidBrush(examdata.Theme.NavigationButtonColourNoHightlight);
			try
			{
				if (this.Enabled == true)
				{
					if (mouseIntersects == true)
					{
						// Finish uses the exit colours whether hovered or not; the other types use
						// the navigation colours.
						if(ButtonFunction == ButtonType.Finish)
						{
							btnBrush = new SolidBrush(examdata.Theme.ExitButtonColorHighlight);
						}
						else{
							btnBrush = new SolidBrush(examdata.Theme.NavigationButtonColourHighlight);
						}
						
						
						e.Graphics.FillPath(btnBrush, path);
						e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0);
					}
					else
					{
						if(ButtonFunction == ButtonType.Finish)
						{
							btnBrush = new SolidBrush(examdata.Theme.ExitButtonColorNoHighlight);
						}
						e.Graphics.FillPath(btnBrush, path);
						e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
					}
				}
				else
				{
					// A disabled button gets a white fill under the normal cache, whatever the
					// cursor does.
					btnBrush = Brushes.White;
					e.Graphics.FillPath(btnBrush, path);
					e.Graphics.DrawImageUnscaled(bmpCache, 0, 0);
				}
			}
			catch (Exception ex)
			{
				utils.Log.LogMessage("Exam.client.navbutton", utils.LogLevel.WARNING, "NavigationButton: Exception OnPaint() {0}", ex.ToString());
			}

			btnBrush = null;
		}

		if (btnText != null)
		{
			using (Brush textBrush = new SolidBrush(examdata.Theme.ForeColour))
			{
				// Centres the label at the bottom: Width 90 and a 40-pixel text give x 25, with
				// the text's top at Height minus the text height.
				e.Graphics.DrawString(btnText, fnt, textBrush, new PointF((this.Width / 2 - szBtnText.Width / 2), Height - szBtnText.Height));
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
		// The cached bitmaps are released only on explicit disposal.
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
