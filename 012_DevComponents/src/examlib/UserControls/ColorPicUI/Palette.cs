/*
 * A drawing palette control that lays out clickable color swatches from a PaletteConfig, along
 * with two swatches for the current draw and erase colors, a line-width combo, a draw-mode
 * drop-down button and a reset button. Display builds this layout and must run after a config is
 * present, because it reads _config and creates the two pens that the swatch and width handlers
 * then replace. Left and right mouse-ups on swatches, width choices, mode buttons and the reset
 * button are each turned into one of five events for the drawing surface. When the config raises
 * ConfigChanged, generated children are disposed and Display rebuilds the control.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using examdata.client.examProperties.answers;
using ClientExam;
using ClientExam.Properties;
using examlib.UserControls.HotSpotUI;
using examlib.UserControls.PaintControls;
using DevComponents.DotNetBar;
using utils;

namespace examlib.UserControls.ColorPicUI
{
	public class Palette : UserControl
	{
		/// <summary>
		/// Pen for drawing. Display creates it with the default fore color; color changes keep its
		/// current width, and width changes keep its current color.
		/// </summary>
		private Pen _selectedPen;

		/// <summary>
		/// Pen for erasing. The width combo sets its width to twice the draw pen's width.
		/// </summary>
		private Pen _erasePen;

		/// <summary>
		/// Swatch inside the gray strip that shows the draw color; left-clicking a palette swatch
		/// updates it.
		/// </summary>
		private ColorBlock CurrentColor;

		/// <summary>
		/// Swatch beside CurrentColor that shows the erase color; right-clicking a palette swatch
		/// updates it.
		/// </summary>
		private ColorBlock BackgroundColor;

		/// <summary>
		/// Display appends each palette swatch it creates to this list.
		/// </summary>
		private List<ColorBlock> cols;

		/// <summary>
		/// Backing delegates for the five events below. Each one is null while it has no
		/// subscribers, so every raise site checks for null first.
		/// </summary>
		private PenWidthChangeEventHandler penWidthChangeHandler;

		private ColorChangeEventHandler foreColorChangeHandler;

		private ColorChangeEventHandler eraseColorChangeHandler;

		private DrawModeChangeEventHandler drawModeChangeHandler;

		private ResetChangeEventHandler resetPicChangeHandler;

		/// <summary>
		/// Source of block size, palette colors, default colors and enabled modes. Display
		/// dereferences it, so the parameterless constructor alone leaves the control unable to
		/// display.
		/// </summary>
		private PaletteConfig _config;

		private System.ComponentModel.IContainer components;

		private ComboBox comboLineSelect;

		private ButtonX btnDrawTypes;

		private ButtonX btnResetPic;

		private ItemContainer itemContainer1;

		private ComboBoxItem comboBoxItem1;

		private ComboBoxItem comboBoxItem2;

		/// <summary>
		/// buttonItem1 to buttonItem3 receive the names Pen, Fill and Eraser in
		/// PopulateDrawTypesButMenu, and buttonItem_Click parses those names back into a DrawType.
		/// </summary>
		private ButtonItem buttonItem1;

		private ButtonItem buttonItem2;

		private ButtonItem buttonItem3;

		private ButtonItem buttonItem4;

		/// <summary>
		/// Assigning here neither subscribes to ConfigChanged nor redraws. Only the PaletteConfig
		/// constructor hooks the event, and a caller must call Display itself.
		/// </summary>
		public PaletteConfig config
		{
			get
			{
				return _config;
			}
			set
			{
				_config = value;
			}
		}

		/// <summary>
		/// Raised by the width combo with the erase pen's width. The add and remove accessors use a
		/// lock-free loop: combine or remove against a snapshot, then CompareExchange, and retry if
		/// another thread changed the field in between.
		/// </summary>
		public event PenWidthChangeEventHandler PenWidthChange
		{
			add
			{
				PenWidthChangeEventHandler penWidthChangeEventHandler = penWidthChangeHandler;
				PenWidthChangeEventHandler penWidthChangeEventHandler2;
				do
				{
					penWidthChangeEventHandler2 = penWidthChangeEventHandler;
					PenWidthChangeEventHandler value2 = (PenWidthChangeEventHandler)System.Delegate.Combine(penWidthChangeEventHandler2, value);
					penWidthChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref penWidthChangeHandler, value2, penWidthChangeEventHandler2);
				}
				while ((object)penWidthChangeEventHandler != (object)penWidthChangeEventHandler2);
			}
			remove
			{
				PenWidthChangeEventHandler penWidthChangeEventHandler = penWidthChangeHandler;
				PenWidthChangeEventHandler penWidthChangeEventHandler2;
				do
				{
					penWidthChangeEventHandler2 = penWidthChangeEventHandler;
					PenWidthChangeEventHandler value2 = (PenWidthChangeEventHandler)System.Delegate.Remove(penWidthChangeEventHandler2, value);
					penWidthChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref penWidthChangeHandler, value2, penWidthChangeEventHandler2);
				}
				while ((object)penWidthChangeEventHandler != (object)penWidthChangeEventHandler2);
			}
		}

		/// <summary>
		/// Raised with the new draw color when a palette swatch gets a left mouse-up. Subscriptions
		/// use the same CompareExchange retry loop as PenWidthChange.
		/// </summary>
		public event ColorChangeEventHandler ForeColorChange
		{
			add
			{
				ColorChangeEventHandler colorChangeEventHandler = foreColorChangeHandler;
				ColorChangeEventHandler colorChangeEventHandler2;
				do
				{
					colorChangeEventHandler2 = colorChangeEventHandler;
					ColorChangeEventHandler value2 = (ColorChangeEventHandler)System.Delegate.Combine(colorChangeEventHandler2, value);
					colorChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref foreColorChangeHandler, value2, colorChangeEventHandler2);
				}
				while ((object)colorChangeEventHandler != (object)colorChangeEventHandler2);
			}
			remove
			{
				ColorChangeEventHandler colorChangeEventHandler = foreColorChangeHandler;
				ColorChangeEventHandler colorChangeEventHandler2;
				do
				{
					colorChangeEventHandler2 = colorChangeEventHandler;
					ColorChangeEventHandler value2 = (ColorChangeEventHandler)System.Delegate.Remove(colorChangeEventHandler2, value);
					colorChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref foreColorChangeHandler, value2, colorChangeEventHandler2);
				}
				while ((object)colorChangeEventHandler != (object)colorChangeEventHandler2);
			}
		}

		/// <summary>
		/// Raised with the new erase color when a palette swatch gets a right mouse-up.
		/// </summary>
		public event ColorChangeEventHandler EraseColorChange
		{
			add
			{
				ColorChangeEventHandler colorChangeEventHandler = eraseColorChangeHandler;
				ColorChangeEventHandler colorChangeEventHandler2;
				do
				{
					colorChangeEventHandler2 = colorChangeEventHandler;
					ColorChangeEventHandler value2 = (ColorChangeEventHandler)System.Delegate.Combine(colorChangeEventHandler2, value);
					colorChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref eraseColorChangeHandler, value2, colorChangeEventHandler2);
				}
				while ((object)colorChangeEventHandler != (object)colorChangeEventHandler2);
			}
			remove
			{
				ColorChangeEventHandler colorChangeEventHandler = eraseColorChangeHandler;
				ColorChangeEventHandler colorChangeEventHandler2;
				do
				{
					colorChangeEventHandler2 = colorChangeEventHandler;
					ColorChangeEventHandler value2 = (ColorChangeEventHandler)System.Delegate.Remove(colorChangeEventHandler2, value);
					colorChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref eraseColorChangeHandler, value2, colorChangeEventHandler2);
				}
				while ((object)colorChangeEventHandler != (object)colorChangeEventHandler2);
			}
		}

		/// <summary>
		/// Raised when a mode button is clicked. It is also raised on every Display, when
		/// PopulateDrawTypesButMenu selects the first enabled mode.
		/// </summary>
		public event DrawModeChangeEventHandler DrawModeChange
		{
			add
			{
				DrawModeChangeEventHandler drawModeChangeEventHandler = drawModeChangeHandler;
				DrawModeChangeEventHandler drawModeChangeEventHandler2;
				do
				{
					drawModeChangeEventHandler2 = drawModeChangeEventHandler;
					DrawModeChangeEventHandler value2 = (DrawModeChangeEventHandler)System.Delegate.Combine(drawModeChangeEventHandler2, value);
					drawModeChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref drawModeChangeHandler, value2, drawModeChangeEventHandler2);
				}
				while ((object)drawModeChangeEventHandler != (object)drawModeChangeEventHandler2);
			}
			remove
			{
				DrawModeChangeEventHandler drawModeChangeEventHandler = drawModeChangeHandler;
				DrawModeChangeEventHandler drawModeChangeEventHandler2;
				do
				{
					drawModeChangeEventHandler2 = drawModeChangeEventHandler;
					DrawModeChangeEventHandler value2 = (DrawModeChangeEventHandler)System.Delegate.Remove(drawModeChangeEventHandler2, value);
					drawModeChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref drawModeChangeHandler, value2, drawModeChangeEventHandler2);
				}
				while ((object)drawModeChangeEventHandler != (object)drawModeChangeEventHandler2);
			}
		}

		/// <summary>
		/// Raised when the reset button is clicked.
		/// </summary>
		public event ResetChangeEventHandler ResetPicChange
		{
			add
			{
				ResetChangeEventHandler resetChangeEventHandler = resetPicChangeHandler;
				ResetChangeEventHandler resetChangeEventHandler2;
				do
				{
					resetChangeEventHandler2 = resetChangeEventHandler;
					ResetChangeEventHandler value2 = (ResetChangeEventHandler)System.Delegate.Combine(resetChangeEventHandler2, value);
					resetChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref resetPicChangeHandler, value2, resetChangeEventHandler2);
				}
				while ((object)resetChangeEventHandler != (object)resetChangeEventHandler2);
			}
			remove
			{
				ResetChangeEventHandler resetChangeEventHandler = resetPicChangeHandler;
				ResetChangeEventHandler resetChangeEventHandler2;
				do
				{
					resetChangeEventHandler2 = resetChangeEventHandler;
					ResetChangeEventHandler value2 = (ResetChangeEventHandler)System.Delegate.Remove(resetChangeEventHandler2, value);
					resetChangeEventHandler = System.Threading.Interlocked.CompareExchange(ref resetPicChangeHandler, value2, resetChangeEventHandler2);
				}
				while ((object)resetChangeEventHandler != (object)resetChangeEventHandler2);
			}
		}

		/// <summary>
		/// The list is created before InitializeComponent. Reading base.Handle forces the window
		/// handle to be created now, and the reset caption is replaced with the localized phrase.
		/// </summary>
		public Palette()
		{
			cols = new List<ColorBlock>();
			InitializeComponent();
			DoubleBuffered = true;
			IntPtr handle = base.Handle;
			btnResetPic.Text = ClientShell.getLanguagePhrase("Reset");
			SetStyle(ControlStyles.OptimizedDoubleBuffer, true);
			SetStyle(ControlStyles.AllPaintingInWmPaint, true);
		}

		/// <summary>
		/// A null config becomes a default PaletteConfig. Subscribing to ConfigChanged makes later
		/// config edits rebuild the palette, but this constructor does not call Display.
		/// </summary>
		public Palette(PaletteConfig p_config)
			: this()
		{
			if (p_config == null)
			{
				p_config = new PaletteConfig();
			}
			config = p_config;
			config.ConfigChanged += c_ConfigChanged;
		}

		public void Display()
		{
			SuspendLayout();
			ClientExam.GeneralUseControls.DrawingControl.SuspendDrawing(this);
			// Clear also removes the three designer controls, which are re-added further down only
			// if they are missing.
			Controls.Clear();
			int spacing = 2;
			int x = spacing;
			int y = spacing;
			int width = _config.BlockSize.Width;
			int height = _config.BlockSize.Height;
			PanelEx panelEx = new PanelEx();
			panelEx.AutoScroll = true;
			panelEx.Location = new Point(x, y);
			panelEx.BackColor = Color.Transparent;
			// The minimum height holds one swatch row plus padding above and below it.
			panelEx.MinimumSize = new Size(0, height + spacing * 2);
			panelEx.Visible = true;
			panelEx.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			Controls.Add(panelEx);
			foreach (Color paletteColor in _config.PaletteColors)
			{
				ColorBlock colorBlock = new ColorBlock(paletteColor, paletteColor.Name);
				colorBlock.Size = new Size(width, height);
				cols.Add(colorBlock);
				panelEx.Controls.Add(colorBlock);
				colorBlock.Location = new Point(x, y);
				x += width + spacing;
				// Wrapping is tested against this control's Width. For example, with Width 82,
				// 20-wide blocks and spacing 2, swatches sit at x = 2, 24 and 46; the next x is
				// 68, and 68 + 20 > 82, so a new row starts, giving three per row.
				if (x + width > Width)
				{
					x = spacing;
					y += height + spacing;
				}
				colorBlock.MouseUp += block_MouseUp;
			}
			// If the last row is partly filled, y still points at its top, so the row height plus
			// padding is added. If the last swatch caused a wrap, the row has already been
			// counted.
			if (x > spacing)
			{
				y += height + spacing * 2;
			}
			x = spacing;
			panelEx.Size = new Size(Width - spacing * 2, y);
			y += spacing;
			// A gray strip holding the draw-color and erase-color swatches side by side, directly
			// below the swatch panel.
			PanelEx panelEx2 = new PanelEx();
			panelEx2.Location = new Point(x, y);
			panelEx2.Size = new Size(Width - spacing * 2, height + spacing * 2);
			panelEx2.BackColor = Color.DarkGray;
			panelEx2.Visible = true;
			panelEx2.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
			Controls.Add(panelEx2);
			// Both pens start at the default width of 1 and keep it until the width combo is used.
			_selectedPen = new Pen(_config.DefaultForeColor);
			CurrentColor = new ColorBlock(_config.DefaultForeColor, _config.DefaultForeColor.Name);
			CurrentColor.Size = new Size(width, height);
			panelEx2.Controls.Add(CurrentColor);
			CurrentColor.Location = new Point(spacing, spacing);
			x = spacing * 2 + width;
			_erasePen = new Pen(_config.DefaultBackColor);
			BackgroundColor = new ColorBlock(_config.DefaultBackColor, _config.DefaultBackColor.Name);
			BackgroundColor.Size = new Size(width, height);
			panelEx2.Controls.Add(BackgroundColor);
			BackgroundColor.Location = new Point(x, spacing);
			x = spacing;
			// Moves y past the strip, which is height plus two spacings tall, plus one extra
			// spacing of gap.
			y += height + spacing * 3;
			if (!Controls.Contains(comboLineSelect))
			{
				Controls.Add(comboLineSelect);
			}
			comboLineSelect.Location = new Point(x, y);
			comboLineSelect.Visible = true;
			y += comboLineSelect.Height + spacing;
			comboLineSelect.Items.Clear();
			for (int i = 0; i < 5; i++)
			{
				comboLineSelect.Items.Add("");
			}
			if (!Controls.Contains(btnDrawTypes))
			{
				Controls.Add(btnDrawTypes);
			}
			btnDrawTypes.Location = new Point(x, y);
			btnDrawTypes.Visible = true;
			y += btnDrawTypes.Height + spacing;
			if (!Controls.Contains(btnResetPic))
			{
				Controls.Add(btnResetPic);
			}
			btnResetPic.Location = new Point(x, y);
			btnResetPic.Visible = true;
			btnResetPic.Click += butResetPic_Click;
			y += btnResetPic.Height + spacing;
			// When the grandparent is a MyPanel, the content is fitted into that panel's client
			// height, minus 16 and minus the horizontal scrollbar when it is visible. If the
			// content is too tall, the bottom controls are stacked upward from the bottom and the
			// swatch panel shrinks, scrolling through AutoScroll.
			if (Parent != null)
			{
				MyPanel myPanel = Parent.Parent as MyPanel;
				int availableHeight = (myPanel != null) ? (myPanel.ClientSize.Height - 16) : 0;
				if (myPanel != null && myPanel.HorizontalScroll.Visible)
				{
					availableHeight -= SystemInformation.HorizontalScrollBarHeight;
				}
				if (myPanel != null && availableHeight < y + spacing)
				{
					y = availableHeight - spacing;
					// A floor on the fitted height. Stacking upward from this value leaves the
					// swatch panel exactly one block high, so at least one swatch row stays
					// visible.
					int minHeight = btnResetPic.Height + spacing + btnDrawTypes.Height + spacing + comboLineSelect.Height + spacing + panelEx2.Height + spacing + height + spacing * 2;
					if (y < minHeight)
					{
						y = minHeight;
					}
					x = spacing;
					y -= btnResetPic.Height + spacing;
					btnResetPic.Location = new Point(x, y);
					y -= btnDrawTypes.Height + spacing;
					btnDrawTypes.Location = new Point(x, y);
					y -= comboLineSelect.Height + spacing;
					comboLineSelect.Location = new Point(x, y);
					x = spacing * 2 + width;
					BackgroundColor.Location = new Point(x, spacing);
					CurrentColor.Location = new Point(spacing, spacing);
					x = spacing;
					y -= panelEx2.Height + spacing;
					panelEx2.Location = new Point(x, y);
					y -= spacing * 2;
					panelEx.Size = new Size(Width - spacing * 2, y);
					// Swatches are resized into two columns that fit beside a vertical scrollbar.
					// For example, a panel 78 wide (Width 82) with a 17-wide scrollbar and spacing
					// 2 gives (78 - 17 - 6) / 2 = 27.
					width = (panelEx.Width - SystemInformation.VerticalScrollBarWidth - spacing * 3) / 2;
					x = spacing;
					y = spacing;
					// Repositions the existing swatches with the new width. With width 27 and
					// Width 82, x goes 2 → 31 → 60, and 60 + 27 > 82 wraps, so there are two per
					// row.
					foreach (Control control in panelEx.Controls)
					{
						control.Size = new Size(width, height);
						control.Location = new Point(x, y);
						x += width + spacing;
						if (x + width > Width)
						{
							x = spacing;
							y += height + spacing;
						}
					}
					// The control then exactly fills the available height.
					y = availableHeight;
				}
			}
			// The menu is rebuilt after layout, which also re-raises DrawModeChange for the first
			// enabled mode.
			PopulateDrawTypesButMenu(_config.EnabledDrawModes);
			// Width is left unchanged, and the height is locked to the computed y.
			MinimumSize = new Size(Width, y);
			Size = MinimumSize;
			ClientExam.GeneralUseControls.DrawingControl.ResumeDrawing(this);
			ResumeLayout();
		}

		/// <summary>
		/// Disposes every child except the three designer controls, which Display re-adds, so the
		/// generated panels and their swatches are released before the rebuild.
		/// </summary>
		private void c_ConfigChanged(object sender, EventArgs e)
		{
			foreach (Control control in Controls)
			{
				if (control != btnDrawTypes && control != comboLineSelect && control != btnResetPic)
				{
					control.Dispose();
				}
			}
			if (config == null)
			{
				config = new PaletteConfig();
			}
			Display();
		}

		/// <summary>
		/// The container always goes first in the list, and buttons follow in the fixed order Pen,
		/// Fill, Eraser whatever order modes has. For example, modes {Eraser, Pen} yields
		/// [container, Pen, Eraser], and Pen is selected.
		/// </summary>
		private void PopulateDrawTypesButMenu(List<PaletteConfig.DrawType> modes)
		{
			List<BaseItem> list = new List<BaseItem>();
			itemContainer1.BackgroundStyle.CornerType = eCornerType.Square;
			itemContainer1.Name = "itemContainer1";
			btnDrawTypes.SubItems.Clear();
			list.Add(itemContainer1);
			if (modes.Contains(PaletteConfig.DrawType.Pen))
			{
				AddButtonToDrawModes(buttonItem1, "Pen", Resources.Pen, list);
			}
			if (modes.Contains(PaletteConfig.DrawType.Fill))
			{
				AddButtonToDrawModes(buttonItem2, "Fill", Resources.fill, list);
			}
			if (modes.Contains(PaletteConfig.DrawType.Eraser))
			{
				AddButtonToDrawModes(buttonItem3, "Eraser", Resources.eraser, list);
			}
			btnDrawTypes.SubItems.AddRange(list.ToArray());
			// Selects the first enabled mode and raises DrawModeChange; nothing is selected when no
			// mode is enabled.
			if (list.Count > 1)
			{
				buttonItem_Click(list[1], EventArgs.Empty);
			}
		}

		/// <summary>
		/// The button name must equal a DrawType member name, because buttonItem_Click parses it.
		/// The image is cast to Bitmap so that its white pixels can be made transparent.
		/// </summary>
		private void AddButtonToDrawModes(ButtonItem but, string szName, System.Drawing.Image im, List<BaseItem> listControls)
		{
			but.GlobalItem = false;
			but.Image = im;
			((Bitmap)but.Image).MakeTransparent(Color.White);
			but.Name = szName;
			listControls.Add(but);
		}

		/// <summary>
		/// Paints each combo item as a black horizontal line through the vertical middle of its
		/// bounds, 2^index wide; index -1 gives 0.5. Exceptions are logged at debug level instead
		/// of propagating out of painting.
		/// </summary>
		private void listBox1_DrawItem(object sender, DrawItemEventArgs e)
		{
			try
			{
				using (Pen pen = new Pen(Color.Black, (float)Math.Pow(2.0, e.Index)))
				{
					e.Graphics.DrawLine(pen, e.Bounds.X, e.Bounds.Y + e.Bounds.Height / 2, e.Bounds.Width + e.Bounds.X, e.Bounds.Y + e.Bounds.Height / 2);
				}
			}
			catch (Exception ex)
			{
				Log.LogMessage("exam.client.palette", LogLevel.Debug, "exception in listBox1_DrawItem error={0}", ex);
			}
		}

		/// <summary>
		/// Handles left and right mouse-ups on palette swatches; other buttons are ignored. The
		/// right branch takes its width from the draw pen, so after it runs the erase pen matches
		/// the draw pen's width until the combo changes again.
		/// </summary>
		private void block_MouseUp(object sender, MouseEventArgs e)
		{
			switch (e.Button)
			{
			case MouseButtons.Left:
			{
				float width = _selectedPen.Width;
				_selectedPen = new Pen((sender as ColorBlock).color, width);
				CurrentColor.color = _selectedPen.Color;
				if (foreColorChangeHandler != null)
				{
					foreColorChangeHandler.Invoke(this, new ColorChangeEventArgs(_selectedPen.Color));
				}
				break;
			}
			case MouseButtons.Right:
			{
				float width = _selectedPen.Width;
				_erasePen = new Pen((sender as ColorBlock).color, width);
				BackgroundColor.color = _erasePen.Color;
				if (eraseColorChangeHandler != null)
				{
					eraseColorChangeHandler.Invoke(this, new ColorChangeEventArgs(_erasePen.Color));
				}
				break;
			}
			}
		}

		/// <summary>
		/// Combo index i gives a draw width of 2^i and an erase width of 2^(i+1); for example,
		/// index 2 gives 4 and 8. Both pens get round caps, the old pens are disposed, and the
		/// event reports the erase width.
		/// </summary>
		private void comboLineSelect_SelectedIndexChanged(object sender, EventArgs e)
		{
			int selectedIndex = comboLineSelect.SelectedIndex;
			Color color = _selectedPen.Color;
			_selectedPen.Dispose();
			_selectedPen = new Pen(color, (float)Math.Pow(2.0, selectedIndex));
			_selectedPen.SetLineCap(LineCap.Round, LineCap.Round, DashCap.Round);
			color = _erasePen.Color;
			_erasePen.Dispose();
			_erasePen = new Pen(color, (float)Math.Pow(2.0, selectedIndex + 1));
			_erasePen.SetLineCap(LineCap.Round, LineCap.Round, DashCap.Round);
			if (penWidthChangeHandler != null)
			{
				penWidthChangeHandler.Invoke(this, new PenWidthChangeEventArgs(_erasePen.Width));
			}
		}

		/// <summary>
		/// Senders other than ButtonItem are ignored. Enum.Parse throws if the button's name is not
		/// a DrawType member. The drop-down button takes on the chosen mode's image.
		/// </summary>
		private void buttonItem_Click(object sender, EventArgs e)
		{
			if (!(sender is ButtonItem))
			{
				return;
			}
			ButtonItem buttonItem = sender as ButtonItem;
			btnDrawTypes.Image = buttonItem.Image;
			PaletteConfig.DrawType mode = (PaletteConfig.DrawType)Enum.Parse(typeof(PaletteConfig.DrawType), buttonItem.Name);
			if (drawModeChangeHandler != null)
			{
				drawModeChangeHandler(this, new DrawModeChangeEventArgs(mode));
			}
		}

		/// <summary>
		/// Forwards the click only when it comes from a ButtonX and there is a subscriber.
		/// </summary>
		private void butResetPic_Click(object sender, EventArgs e)
		{
			if (sender is ButtonX && resetPicChangeHandler != null)
			{
				resetPicChangeHandler(this, e);
			}
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && components != null)
			{
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// The combo uses OwnerDrawVariable with ItemHeight 34, so listBox1_DrawItem paints its
		/// items. All four button items share buttonItem_Click.
		/// </summary>
		private void InitializeComponent()
		{
			this.comboLineSelect = new System.Windows.Forms.ComboBox();
			this.btnDrawTypes = new DevComponents.DotNetBar.ButtonX();
			this.btnResetPic = new DevComponents.DotNetBar.ButtonX();
			this.itemContainer1 = new DevComponents.DotNetBar.ItemContainer();
			this.buttonItem1 = new DevComponents.DotNetBar.ButtonItem();
			this.buttonItem2 = new DevComponents.DotNetBar.ButtonItem();
			this.buttonItem4 = new DevComponents.DotNetBar.ButtonItem();
			this.buttonItem3 = new DevComponents.DotNetBar.ButtonItem();
			this.comboBoxItem1 = new DevComponents.DotNetBar.ComboBoxItem();
			this.comboBoxItem2 = new DevComponents.DotNetBar.ComboBoxItem();
			base.SuspendLayout();
			this.comboLineSelect.AllowDrop = true;
			this.comboLineSelect.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable;
			this.comboLineSelect.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.comboLineSelect.FormattingEnabled = true;
			this.comboLineSelect.ItemHeight = 34;
			this.comboLineSelect.Location = new System.Drawing.Point(3, 49);
			this.comboLineSelect.Name = "comboLineSelect";
			this.comboLineSelect.Size = new System.Drawing.Size(75, 40);
			this.comboLineSelect.TabIndex = 2;
			this.comboLineSelect.DrawItem += new System.Windows.Forms.DrawItemEventHandler(listBox1_DrawItem);
			this.comboLineSelect.SelectedIndexChanged += new System.EventHandler(comboLineSelect_SelectedIndexChanged);
			this.btnDrawTypes.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnDrawTypes.AutoExpandOnClick = true;
			this.btnDrawTypes.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnDrawTypes.Location = new System.Drawing.Point(3, 95);
			this.btnDrawTypes.Name = "btnDrawTypes";
			this.btnDrawTypes.Size = new System.Drawing.Size(75, 40);
			this.btnDrawTypes.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnDrawTypes.TabIndex = 0;
			this.btnResetPic.AccessibleRole = System.Windows.Forms.AccessibleRole.PushButton;
			this.btnResetPic.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
			this.btnResetPic.Location = new System.Drawing.Point(3, 141);
			this.btnResetPic.Name = "btnResetPic";
			this.btnResetPic.Size = new System.Drawing.Size(75, 40);
			this.btnResetPic.Style = DevComponents.DotNetBar.eDotNetBarStyle.StyleManagerControlled;
			this.btnResetPic.TabIndex = 1;
			this.btnResetPic.Text = "Reset";
			this.itemContainer1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.itemContainer1.Name = "itemContainer1";
			this.itemContainer1.TitleStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
			this.buttonItem1.Name = "buttonItem1";
			this.buttonItem1.Click += new System.EventHandler(buttonItem_Click);
			this.buttonItem2.Name = "buttonItem2";
			this.buttonItem2.Click += new System.EventHandler(buttonItem_Click);
			this.buttonItem4.Name = "buttonItem4";
			this.buttonItem4.Click += new System.EventHandler(buttonItem_Click);
			this.buttonItem3.Name = "buttonItem3";
			this.buttonItem3.Click += new System.EventHandler(buttonItem_Click);
			this.comboBoxItem1.DropDownHeight = 106;
			this.comboBoxItem1.Name = "comboBoxItem1";
			this.comboBoxItem2.DropDownHeight = 106;
			this.comboBoxItem2.Name = "comboBoxItem2";
			base.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
			base.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
			base.Controls.Add(this.btnDrawTypes);
			base.Controls.Add(this.btnResetPic);
			base.Controls.Add(this.comboLineSelect);
			base.DoubleBuffered = true;
			base.Name = "Palette";
			base.Size = new System.Drawing.Size(82, 234);
			base.ResumeLayout(false);
		}
	}
}
