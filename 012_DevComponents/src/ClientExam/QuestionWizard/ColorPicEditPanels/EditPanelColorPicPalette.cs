using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

using examdata.client.examProperties.answers;
using examlib.UserControls.ColorPicUI;

namespace ClientExam.QuestionWizard.ColorPicEditPanels
{
    public partial class EditPanelColorPicPalette : SuperEditPanel
    {
        private EditColourPicCtrl _ctrl;
        private ColourPic _answer;

        public EditPanelColorPicPalette( ColourPic answer, EditColourPicCtrl ctrl)
        {
            base.init(answer, ctrl);
            _answer = answer;
            _ctrl = ctrl;
            InitializeComponent();

            IntPtr handle = Handle;  // force window handle creation so that it's on the GUI thread. Don't delete this. ::
                                     // fixes obscure unable to find form associated with callback error on click of Question Settings button. (the first time).  

            base.DoubleBuffered = true;

            btnAddToPalette.Text   = ClientShell.getLanguagePhrase("Add To Palette");
            btnPaletteRemove.Text  = ClientShell.getLanguagePhrase("Remove From Palette");
            chkFill.Text           = ClientShell.getLanguagePhrase("Enable Fill");
            chkText.Text           = ClientShell.getLanguagePhrase("Enable Text");
            
            // Checkbox states are set before the handlers are attached, so loading them does not
            // save or redraw.
            chkFill.Checked  = _answer.PaletteObj.FillEnabled;
            chkText.Checked  = _answer.PaletteObj.TextEnabled;

            chkFill.CheckedChanged += chkFill_CheckedChanged; // if fill enable state changes, save and redraw
            chkText.CheckedChanged += chkText_CheckedChanged;
            colorCombControl1.SelectedColorChanged += colorCombControl1_SelectedColorChanged;
            btnAddToPalette.Click += btnAddToPalette_Click;
            btnPaletteRemove.Click += btnPaletteRemove_Click;

            _ctrl.ForeColorChange += ForeColorChanged;
            _ctrl.EraseColorChange += EraseColorChanged;
            // colorBlock1 holds the colour that Add and Remove act on; it starts as blue.
            colorBlock1.color = Color.Blue;
            colorBlock1.Cursor = Cursors.Hand;
            chkText.Visible = false;

            this.VisibleChanged += EditPanelColorPicPalette_VisibleChanged;
            this.Disposed += (s, ev) => { _ctrl.ForeColorChange -= ForeColorChanged; _ctrl.EraseColorChange -= EraseColorChanged; };
        }

        public override String blurb()
        {
            return ClientShell.getLanguagePhrase("Palette Edit");
        }

        public override String ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("the Palette Editor");
        }


        /// <summary>
        /// Unhooks from _ctrl, which outlives this panel, so its colour events stop calling into
        /// this panel.
        /// </summary>
        ~EditPanelColorPicPalette()
        {
            _ctrl.ForeColorChange -= ForeColorChanged;
            _ctrl.EraseColorChange -= EraseColorChanged;
        }

        private delegate void delPenChange(Object sender, ColorChangeEventArgs e);
        /// <summary>
        /// _ctrl may raise colour events off the GUI thread; BeginInvoke reposts the call to the
        /// thread that owns the handle and returns at once.
        /// </summary>
        private void EraseColorChanged(Object sender, ColorChangeEventArgs e)
        { // watch out for background thread wanting to update the UI. requires a delegate done here in case control wants to fire these events.
            if (InvokeRequired)
            {
                BeginInvoke(new delPenChange(EraseColorChanged), sender, e);
                return;
            }
            // The model is updated and saved before the swatch changes, so the saved palette
            // matches the chosen colour.
            _answer.PaletteObj.DefaultBackColor = e.color;
            saveAndReDisplayAnswer();
            colorBlock1.color = e.color;
        }

        private void ForeColorChanged(Object sender, ColorChangeEventArgs e)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new delPenChange(ForeColorChanged), sender, e);
                return;
            }
            _answer.PaletteObj.DefaultForeColor = e.color;
            saveAndReDisplayAnswer();
            colorBlock1.color = e.color;
        }


        void EditPanelColorPicPalette_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Select the left and right mouse starting colors,")
                              +"\r\n"+ClientShell.getLanguagePhrase("Edit the palette colours and options available.") );
                _ctrl.showPalette();
            }
        }

        void colorCombControl1_SelectedColorChanged(object sender, EventArgs e)
        {
            colorBlock1.color = colorCombControl1.SelectedColor;
        }


        void chkFill_CheckedChanged(object sender, EventArgs e)
        {
            _answer.PaletteObj.FillEnabled = chkFill.Checked;
            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }



        void btnAddToPalette_Click(object sender, EventArgs e)
        {
            // The palette holds at most 70 colours; at the limit nothing is added and a message is
            // shown.
            if (_answer.PaletteObj.NumOfPaletteColors < examdata.StaticValues.MaxItems)
            {
                _answer.PaletteObj.AddColor(colorBlock1.color);
                _ctrl.UpdatePaletteDisplay();
                SaveOnly();
            }
            else
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }



        void chkText_CheckedChanged(object sender, EventArgs e)
        {
            _answer.PaletteObj.TextEnabled = chkText.Checked;
            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }

        void btnPaletteRemove_Click(object sender, EventArgs e)
        {
            // Colours are compared by their A, R, G and B values, so a named colour and an ARGB
            // colour with the same values count as equal. A removed default fore colour falls back
            // to palette entry 0 and a removed erase colour to entry 1; each applies only when
            // that entry still exists.
            _answer.PaletteObj.RemoveColor(colorBlock1.color);

            // if removing the default color - set the default color index back to list position 0
            if (   (_answer.PaletteObj.DefaultForeColor.A == colorBlock1.color.A)
                && (_answer.PaletteObj.DefaultForeColor.R == colorBlock1.color.R)
                && (_answer.PaletteObj.DefaultForeColor.G == colorBlock1.color.G)
                && (_answer.PaletteObj.DefaultForeColor.B == colorBlock1.color.B)
                && (_answer.PaletteObj.NumOfPaletteColors > 0) )
               _answer.PaletteObj.DefaultForeColor = _answer.PaletteObj.PaletteColors[0];

            // if removing the erase color - set the erase color index back to list position 1
            if (   (_answer.PaletteObj.DefaultBackColor.A == colorBlock1.color.A)
                && (_answer.PaletteObj.DefaultBackColor.R == colorBlock1.color.R)
                && (_answer.PaletteObj.DefaultBackColor.G == colorBlock1.color.G)
                && (_answer.PaletteObj.DefaultBackColor.B == colorBlock1.color.B)
                && (_answer.PaletteObj.NumOfPaletteColors > 1))
                _answer.PaletteObj.DefaultBackColor = _answer.PaletteObj.PaletteColors[1];

            _ctrl.UpdatePaletteDisplay();
            SaveOnly();
        }

        private void colorBlock1_Click(object sender, EventArgs e)
        {
            // The swatch changes only when the dialog is confirmed with OK; Cancel keeps the
            // current colour.
            if (colorDialog1.ShowDialog(this) == DialogResult.OK)
                colorBlock1.color = colorDialog1.Color;
        }


    } // cls EditPanelColorPicPalette

} // nSpace  ClientExam.QuestionWizard.ColorPicEditPanels
