/*
 * Text-entry control with a font size box and a font name box above a text box. Pressing Return
 * raises TextChange with the current text, and choosing a size and name sets the text box font.
 * ValidateLocation and setLocation place the control inside a panel.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using utils;

namespace examlib.UserControls.PaintControls
{
    public delegate void TextChangeEventHandler(object sender, TextChangedEventArgs e);

    public class TextInput : UserControl
    {
        private DevComponents.DotNetBar.ItemPanel itemPanel1;
        private DevComponents.DotNetBar.ComboBoxItem comboFontSize;
        private DevComponents.DotNetBar.ComboBoxItem comboFontName;
        /// <summary>
        /// Point sizes offered; index 1 ("9") is the starting selection.
        /// </summary>
        private static string[] truetypesize = { "8", "9", "10", "11", "12", "14", "16", "18", "20", "22", "24", "26", "28", "36", "48", "72" };
        private TextBox textBoxX1;

        private void InitializeComponent()
        {
            textBoxX1 = new TextBox();
            itemPanel1 = new DevComponents.DotNetBar.ItemPanel();
            comboFontSize = new DevComponents.DotNetBar.ComboBoxItem();
            comboFontName = new DevComponents.DotNetBar.ComboBoxItem();
            this.SuspendLayout();
            // 
            // textBoxX1
            // 
            textBoxX1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            textBoxX1.Location = new Point(3, 31);
            textBoxX1.Name = "textBoxX1";
            textBoxX1.Size = new Size(116, 20);
            textBoxX1.TabIndex = 0;
            textBoxX1.KeyDown += textBoxX1_KeyDown;
            textBoxX1.PreviewKeyDown += textBoxX1_PreviewKeyDown;
            textBoxX1.KeyPress += textBoxX1_KeyPress;
            // 
            // itemPanel1
            // 
            itemPanel1.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            itemPanel1.BackgroundStyle.Class = "ItemPanel";
            itemPanel1.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Square;
            itemPanel1.ContainerControlProcessDialogKey = true;
            itemPanel1.Items.AddRange(new DevComponents.DotNetBar.BaseItem[] { comboFontSize, comboFontName });
            itemPanel1.LicenseKey = "DOTNETBAR-LICENSE-KEY";
            itemPanel1.Location = new Point(3, 2);
            itemPanel1.Name = "itemPanel1";
            itemPanel1.ResizeItemsToFit = false;
            itemPanel1.Size = new Size(116, 28);
            itemPanel1.TabIndex = 3;
            itemPanel1.Text = "itemPanel1";
            // 
            // comboFontSize
            // 
            comboFontSize.ComboWidth = 50;
            comboFontSize.DropDownHeight = 60;
            comboFontSize.DropDownWidth = 50;
            comboFontSize.Name = "comboFontSize";
            comboFontSize.Text = "comboBoxItem4";
            comboFontSize.SelectedIndexChanged += UserChangedFont;
            // 
            // comboFontName
            // 
            comboFontName.ComboWidth = 60;
            comboFontName.DropDownHeight = 106;
            comboFontName.DropDownWidth = 242;
            comboFontName.FontCombo = true;
            comboFontName.Name = "comboFontName";
            comboFontName.SelectedIndexChanged += UserChangedFont;
            // 
            // TextInput
            // 
            this.AutoSize = true;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Controls.Add(itemPanel1);
            this.Controls.Add(textBoxX1);
            this.Name = "TextInput";
            this.Size = new Size(121, 53);
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Raised on each Return press; the text is not cleared afterwards.
        /// </summary>
        private void textBoxX1_PreviewKeyDown(object sender, PreviewKeyDownEventArgs e)
        {
            if ((e.KeyCode == Keys.Return) && (TextChange != null))
            {
                TextChange(this, new TextChangedEventArgs(textBoxX1.Text));
            }
        }

        public event TextChangeEventHandler TextChange;

        public Point TextLocation = new Point(0, 0);
        public TextInput()
        {
            InitializeComponent();
            foreach (string str in truetypesize)
            {
                this.comboFontSize.Items.Add(str);
            }
            this.comboFontSize.SelectedIndex = 1;
            comboFontName.ComboBoxEx.FindString(this.Font.Name);

        }

        /// <summary>
        /// Right and bottom are clamped before left and top, so a control larger than the panel
        /// ends up at 0. Example: panel 200x100, control 121x53, p (150,80) gives (79,47).
        /// </summary>
        public Point ValidateLocation(Point p, Size PanelSize)
        {
            if (p.Y + this.Height > PanelSize.Height)
            {
                p.Y = PanelSize.Height - this.Height;
            }
            if (p.X + this.Width > PanelSize.Width)
            {
                p.X = PanelSize.Width - this.Width;
            }
            if (p.X < 0)
            {
                p.X = 0;
            }
            if (p.Y < 0)
            {
                p.Y = 0;
            }
            return p;
        }

        /// <summary>
        /// Subtracts the text box offset (3,31) so the text box, not the control corner, lands at
        /// p: p (10,20) gives (7,-11), then (7,0).
        /// </summary>
        public void setLocation(Point p)
        {
            p = new Point(p.X - textBoxX1.Location.X, p.Y - textBoxX1.Location.Y);

            if (p.X < 0)
            {
                p.X = 0;
            }
            if (p.Y < 0)
            {
                p.Y = 0;
            }
            this.Location = p;
        }

        private void UserChangedFont(object sender, EventArgs e)
        {
            // Needs both a font name and a size before a font can be built.
            if ((this.comboFontName.SelectedItem != null) && (this.comboFontSize.SelectedItem != null))
            {
                try
                {
                    // The size text is parsed as a whole number before use.
                    Font font = new Font(this.comboFontName.SelectedItem.ToString(), (float)Convert.ToInt32(this.comboFontSize.SelectedItem));
                    this.textBoxX1.Font = font;
                    this.textBoxX1.Refresh();
                    this.textBoxX1.Focus();
                }
                catch (Exception exception)
                {
                    Log.LogMessage("exam.client.textInput", LogLevel.ERROR, "exception in listBox1_DrawItem error={0}", new object[] { exception });
                }
            }
        }

        public Font DrawingFont
        {
            get { return this.textBoxX1.Font; }
            set { this.textBoxX1.Font = value; }
        }

        /// <summary>
        /// Moves focus to the text box each time the control is shown.
        /// </summary>
        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (this.Visible)
            {
                this.textBoxX1.Focus();
            }
        }

        private void textBoxX1_KeyPress(object sender, KeyPressEventArgs e)
        {
        }

        private void textBoxX1_KeyDown(object sender, KeyEventArgs e)
        {
        }
    }
}
