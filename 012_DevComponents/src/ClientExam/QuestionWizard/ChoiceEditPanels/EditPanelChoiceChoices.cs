/*
 * Edits the choices of a multiple-choice answer inside the question wizard. Each choice is shown
 * as three controls, an image button, a text box and a remove button, placed in a two-row grid
 * inside the inherited scroll panel. Adding a choice appends one set of controls, while removing
 * one rebuilds every set through InitControls because each set carries its choice index. Text,
 * image and removal changes update the MultiChoice and then save it and redraw the answer control
 * through the base class helpers.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Threading;

using System.Windows.Forms;

using DevComponents.DotNetBar;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

using examlib;
using examlib.Usercontrols;
using examlib.UserControls;

namespace ClientExam.QuestionWizard.ChoiceEditPanels
{
    public class EditPanelChoiceChoices : EditPanelGenericAddAndScroll
    {
        examlib.UserControls.MultiChoiceUI.EditMultiChoice _ctrl;
        MultiChoice _answer;

        /// <summary>
        /// Maps each choice index to its image button, text box and remove button; it is recreated
        /// on every generateControls call.
        /// </summary>
        Dictionary<int, Control[]> buttonSets;

        public EditPanelChoiceChoices(MultiChoice Answer, examlib.UserControls.MultiChoiceUI.EditMultiChoice ctrl) : base(Answer, ctrl)
        {
            _ctrl = ctrl;
            _answer = Answer;

            // Forces creation of the window handle before the base helpers use BeginInvoke.
            IntPtr h = Handle; 
            DoubleBuffered = true;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add Choice");
            InitControls();
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers");
        }
        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add All Answer Options, and set the words / images for them"));
                // While this page is visible, the answer control is shown with no special view
                // mode.
                _ctrl.ViewOnly(examlib.UserControls.MultiChoiceUI.AnswerView.None);
            }
           
        }
        protected override void btnAdd_Click(object sender, EventArgs e) {
            // New choices are refused once StaticValues.MaxItems is reached, and a message box is
            // shown instead.
            if (_answer.AnswerCount < StaticValues.MaxItems)
            {
                int idx = _answer.AnswerCount;
                // The new choice is appended at the end, its text is the index as a string, and
                // its image ID is uint.MaxValue, the value removeImage also uses for a choice with
                // no image.
                _answer.addAnswer(new Item(_answer.massStore, string.Format("{0}", idx), uint.MaxValue), idx, false);
                RecalcSaveAndReDrawAnswer();
                // Only the new set is added to the panel instead of rebuilding them all, and its
                // text box (element 1) gets focus.
                var controls = AddButton(idx);
                scrollPnl.Controls.AddRange(controls);
                controls[1].Focus();
            }
            else
            {
                MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        protected override List<Control> generateControls()
        {
            // Starting a fresh dictionary keeps AddButton's Add from throwing on indexes kept from
            // an earlier build.
            buttonSets = new Dictionary<int, Control[]>();
            List<Control> ctrls = new List<Control>();
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                ctrls.AddRange(AddButton(i));
            }
            
            return ctrls;
        }

        private Control[] AddButton(int idx)
        {
            Item item = _answer.getAnswer(idx);
            ButtonX btnImg = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);
            // The index is encoded in the name, and the click handlers read it back through
            // AnswerUtils.getIndexFromControlbyName.
            btnImg.Name = string.Format("btn{0}", idx);

            int y = 0;
            int x = 0;
            // Odd indexes go in the second row and every pair shares a column 206px wide, e.g.
            // index 0 at (0,0), 1 at (0,35), 2 at (206,0), 5 at (412,35).
            if (idx % 2 == 1)
                y = 35;
            x = (idx / 2) * 206;

            // AutoScrollPosition is negative when the panel is scrolled, so adding it keeps a set
            // added later at its place in the scrolled content.
            btnImg.Location = new Point(x + 8 + scrollPnl.AutoScrollPosition.X, y + 3 + scrollPnl.AutoScrollPosition.Y);
            
            btnImg.Size = new Size(42, 32);
           
            ContextMenuStrip cms = new ContextMenuStrip();
            ToolStripMenuItem remImg = new ToolStripMenuItem();

            cms.Items.AddRange(new ToolStripItem[] { remImg });
            cms.Size = new System.Drawing.Size(153, 48);
            remImg.Size = new System.Drawing.Size(152, 22);
            remImg.Text = ClientShell.getLanguagePhrase("Remove");
            // The Tag links the menu item back to its image button so removeImage can find the
            // choice.
            remImg.Tag = btnImg;
            remImg.Click += new EventHandler(removeImage);

            btnImg.ContextMenuStrip = cms;
            // The image is loaded on the thread pool, given the image ID, the button and the store
            // in one object array.
            ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { item.ImageID, btnImg, _answer.massStore });
            btnImg.Click +=new EventHandler(btnImage_Click);



            TextBox txt = new TextBox();

            txt.Location = new System.Drawing.Point(btnImg.Right + 3, btnImg.Top);
            txt.Size = new System.Drawing.Size(128, 32);
            txt.Text = item.Text;
            // The text box keeps its index in Tag rather than in its name.
            txt.Tag = idx;
            txt.TextChanged += new EventHandler(txt_TextChanged);

            ButtonX btnRem = new ButtonX();

            btnRem.ColorTable = eButtonColor.OrangeWithBackground;
            btnRem.Size = new Size(32, 32);
            btnRem.Location = new Point(txt.Right + 3, btnImg.Top);
            btnRem.Image = ClientExam.Properties.Resources.DeleteImage;
            btnRem.Name = string.Format("rem{0}", idx);

            
            btnRem.Click += new EventHandler(btnRemove_Click);
            

            Control[] ret = new Control[] { btnImg, txt, btnRem };
            buttonSets.Add(idx,ret);
            return ret;
        }

        /// <summary>
        /// Clears a choice's image from the context menu, doing nothing if it already has none,
        /// then saves, redraws the answer and reloads the button image for the cleared ID.
        /// </summary>
        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem remImg = sender as ToolStripMenuItem;
            if (remImg != null)
            {
                ButtonX btn = remImg.Tag as ButtonX;
                if (btn != null)
                {
                    int idx = AnswerUtils.getIndexFromControlbyName(btn as Control);
                    if (idx > -1)
                    {
                        Item item = _answer.getAnswer(idx);
                        if (item.ImageID != uint.MaxValue)
                        {
                            item.ImageID = uint.MaxValue;
                            RecalcSaveAndReDrawAnswer();
                            ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { item.ImageID, btn, _answer.massStore });
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes the edited text into its choice, redraws the answer control, then saves and
        /// redraws it once more.
        /// </summary>
        private void txt_TextChanged(object sender, EventArgs e) {
            TextBox txt = sender as TextBox;
            if (txt != null) {
                int idx = (int)txt.Tag;
                _answer.getAnswer(idx).Text = txt.Text;
                _ctrl.Display();
                saveAndReDisplayAnswer();
            }
            return;
        }

        /// <summary>
        /// Removing a choice shifts the indexes of the ones after it, so every control set is
        /// rebuilt to match the new names and tags.
        /// </summary>
        private void btnRemove_Click(object sender, EventArgs e) {
            int idx = AnswerUtils.getIndexFromControlbyName(sender as Control);
            if (idx > -1) {
                _answer.removeAnswer(idx);

                RecalcSaveAndReDrawAnswer();

                InitControls(); 

                
            }
        }

        /// <summary>
        /// Opens the image picker for the clicked choice, and on OK stores the chosen file ID,
        /// saves, redraws and loads the new image into the button.
        /// </summary>
        private void btnImage_Click(object sender, EventArgs e) {
            int idx = AnswerUtils.getIndexFromControlbyName(sender as Control);
            if (idx > -1) {
                ButtonX btnImg = sender as ButtonX;

                EditAttachSelectDialog eas = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.IMAGE);
                // The dialog's handle is created before it is shown.
                IntPtr h = eas.Handle;
                if (eas.ShowDialog(this) == DialogResult.OK) {
                    _answer.getAnswer(idx).ImageID = eas.FileID;
                    RecalcSaveAndReDrawAnswer();
                    ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { _answer.getAnswer(idx).ImageID, btnImg, _answer.massStore });
                }
            }
        }

        #region Component Designer generated code

        private System.ComponentModel.IContainer components;
      

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent() {
            this.SuspendLayout();
            // 
            // EditPanelChoiceChoices
            // 
            this.Name = "EditPanelChoiceChoices";
            this.Size = new System.Drawing.Size(442, 200);
            this.ResumeLayout(false);

        }

        #endregion
    }
   
}
