using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using examlib.UserControls.HotSpotUI;
using examlib.Usercontrols;
using examlib.UserControls.PaintControls;

using examdata;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.HotSpotEditPanels
{
    /// <summary>
    /// Edit Panel for HotSpot Items
    /// </summary>
    public class EditPanelHotSpots : EditPanelGenericAddAndScroll
    {
        #region Private Members
        private EditHotSpotCtrl _ctrl;
        private HotSpot _answer;
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// List of Buttons used to draw outline of HotSpots
        /// </summary>
        private List<DevComponents.DotNetBar.ButtonX> HotSpotButtonList = new List<DevComponents.DotNetBar.ButtonX>();
        /// <summary>
        /// List containing remove buttons (used to enable / disable when drawing
        /// must be created as buttons are added, dynamically
        /// </summary>
        private List<DevComponents.DotNetBar.ButtonX> removeButtons=new List<DevComponents.DotNetBar.ButtonX>();
        /// <summary>
        /// Current HotSpot being drawn.
        /// -1 being not drawing, any other integer being currently being drawn
        /// </summary>
        int iCurrentHotSpot=-1;
        #endregion
        #region Initialization
        /// <summary>
        /// Creates <c>EditPanelHotSpots</c>.
        /// </summary>
        /// <param name="answer">The item that us being used to hold all this information.</param>
        public EditPanelHotSpots(HotSpot answer, EditHotSpotCtrl ctrl)
            :base(answer, ctrl)
        {
            _ctrl = ctrl;
            _answer = answer;

            // Reading Handle forces the window handle to be created now, before any child controls
            // are built or shown.
            IntPtr h = Handle;

            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Hotspot");

            // Builds the button groups for answers that already exist; runs last because it uses
            // _ctrl and _answer.
            InitControls();
        }
        #endregion

        /// <summary>
        /// <see cref="EditPanel.blurb"/>
        /// </summary>
        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }

        /// <summary>
        /// <see cref="EditPanel.ToolTipBlurb"/>
        /// </summary>
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers");
        }
        /// <summary>
        /// <see cref="SuperEditPanel.controlVisibleChanged"/>
        /// </summary>
        public override void controlVisibleChanged()
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add / Define all Hotspots,") +
                    "\r\n" +
                    ClientShell.getLanguagePhrase("Draw / ReDraw - click to define a point for your region, you will need a minimum of 3 points.")
                    + "\r\n" +
                    ClientShell.getLanguagePhrase("Please continue in the same direction after the 2nd point (e.g. clockwise or anti-clockwise)")
                    );
            }
            else
            {
                // Hiding the panel in the middle of a drawing ends that drawing, so the shape
                // never stays open while another panel is showing.
                CloseAnyDrawingBtns();
            }
        }

        /// <summary>
        /// Changes any drawing buttons currently active back to the 'Draw' state
        /// </summary>
        private void CloseAnyDrawingBtns()
        {
            // Matches the translated "End" label, which is how a button marks the one drawing
            // still open. A change to that phrase must be made in both places.
            foreach (DevComponents.DotNetBar.ButtonX b in HotSpotButtonList)
            {
                if (b.Text.Equals(ClientShell.getLanguagePhrase("End")))
                {
                    // Goes through the normal click handler so the shape is closed, saved and the
                    // buttons re-enabled as if the author had clicked End.
                    AnsButton_Click(b, EventArgs.Empty);
                }
            }
        }

        #region Button Clicked Events
        /// <summary>
        /// Used when user clicks on the 'Add Hotspot' to create and display
        /// a new button to allow ther user to draw the hotspot.
        /// </summary>
        /// <param name="sender">The sender of the object.</param>
        /// <param name="e">Event arguments</param>
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            /// Determines the new spot for the button
            int idx = _answer.AnswerCount;
            // Accepts indexes 0 to 70, so at most 71 hotspots can exist.
            if (idx <= StaticValues.MaxItems)
            {
                /// close any items already being drawn
                /// (user may have been working and started a new drawing)
                CloseAnyDrawingBtns();

                // A new region starts with no outline and a transparent colour. uint.MaxValue is
                // passed for the last argument, the same value the match items use to mean no
                // image.
                ItemArea newItem = new ItemArea(_answer.massStore,null,Color.Transparent,null,uint.MaxValue);

                // The answer is added to the model first, because AddButton reads it back by this
                // index.
                _answer.addAnswer(newItem, idx);

                saveAndReDisplayAnswer();

                // Only the new group is appended; existing controls are left as they are, not
                // rebuilt.
                scrollPnl.Controls.AddRange(AddButton(idx));
            }
            else
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."),
                    ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        /// <summary>
        /// <see cref="EditPanelGenericAddAndScroll.generateControls"/>
        /// </summary>
        /// <returns>List of controls that have been created.</returns>
        protected override List<System.Windows.Forms.Control> generateControls()
        {
            // The list is cleared so it matches the controls being rebuilt. removeButtons is not
            // cleared here.
            HotSpotButtonList.Clear();

            List<System.Windows.Forms.Control> cols = new List<System.Windows.Forms.Control>();
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                cols.AddRange(AddButton(i));
            }

            return cols;
        }

        /// <summary>
        /// Creates a control group to add to the panel based on the given item to add.
        /// </summary>
        /// <param name="iItemToAdd">The answer index to use in creating new controls.</param>
        /// <returns>The newly created controls.</returns>
        private System.Windows.Forms.Control[] AddButton(int iItemToAdd)
        {
            // What to add.
            ItemArea item = _answer.getAnswer(iItemToAdd);

            // Never read in this method.
            bool correctAnswer = _answer.CorrectAnswersContains(iItemToAdd);

            // imageSource and image are fetched here but not used to build any control.
            string imageSource = item.Text;

            Image image = item.getImage();

            DevComponents.DotNetBar.ButtonX btn = new DevComponents.DotNetBar.ButtonX();
            btn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;

            // The index is carried in the name; AnsButton_Click parses everything after "Ans" back
            // to an int. Keep the three-character prefix.
            btn.Name = "Ans" + iItemToAdd;
            /* Find where to put the panel and add it. */
            int iYPos = 0;
            int iXPos = 0;

            // Odd items go on a second row 35 px lower, so items fill the columns in pairs top
            // then bottom.
            if (iItemToAdd % 2 == 1)
                iYPos = 35;
            else
                iYPos = 0;

            // Column width is 142 px: draw button 64, colour 32, remove button 32, plus gaps
            // 3+3+8. Item 5 goes in column 2 at x=284, on the lower row.
            iXPos = (iItemToAdd / 2) * (32 + 64 + 3 + 32 + 3 + 8);

            // Adding AutoScrollPosition (zero or negative) places the button correctly even when
            // the panel has been scrolled.
            btn.Location = new Point(iXPos + 8 + scrollPnl.AutoScrollPosition.X, iYPos + 3 + scrollPnl.AutoScrollPosition.Y);

            btn.Text = ClientShell.getLanguagePhrase("Draw");

            PointF[] p = _answer.getAnswer(iItemToAdd).selectArea;
            // A polygon needs at least 3 points, so only then is the region shown as already
            // drawn.
            if (p != null && p.Length > 2)
            {
                btn.Text = ClientShell.getLanguagePhrase("ReDraw");
            }

            btn.Size = new Size(64, 32);
            ColorBlock color = new ColorBlock(DrawingUtils.getSelectionColors(iItemToAdd),
                "Color" + iItemToAdd);
            color.Location = new Point(btn.Right + 3, btn.Top);
            color.Size = new Size(32, 32);
            // The draw button holds its colour block here; AnsButton_Click reads the colour back
            // from Tag.
            btn.Tag = color;

            DevComponents.DotNetBar.ButtonX removeBtn = new DevComponents.DotNetBar.ButtonX();
            removeBtn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            // The index in Tag is fixed when the controls are built. After a removal, InitControls
            // rebuilds them so the indexes match again.
            removeBtn.Tag = iItemToAdd;
            removeBtn.Location = new Point(color.Right + 3, color.Top);
            removeBtn.Anchor = System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left;
            removeBtn.Size = new Size(32, 32);
            removeBtn.Image = ClientExam.Properties.Resources.DeleteImage;
            removeBtn.Click += new EventHandler(btnRemove_Click);

            removeButtons.Add(removeBtn);
            HotSpotButtonList.Add(btn);

            btn.Click += new EventHandler(AnsButton_Click);

            return new System.Windows.Forms.Control[] { btn, color, removeBtn };
        }

        /// <summary>
        /// Removes the given click host object from the screen and the internal lists.
        /// </summary>
        /// <param name="sender">The host of the changes.</param>
        /// <param name="e">Arguments determining the host's selection.</param>
        private void btnRemove_Click(object sender, EventArgs e)
        {
            /// Tag value conatins an integer
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            if (null != btn && btn.Tag is Int32)
            {
                int idx = (Int32)btn.Tag;
                _answer.removeAnswer(idx);
            }
            // The controls are rebuilt even when no index was removed, so the panel always
            // reflects the model.
            InitControls();
            RecalcSaveAndReDrawAnswer();
        }

        /// <summary>
        /// Event called when Ans button pushed
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void AnsButton_Click(object sender, EventArgs e)
        {
            // sender HotSpotButtons (e.g. Ans1)
            DevComponents.DotNetBar.ButtonX btnClicked = sender as DevComponents.DotNetBar.ButtonX;

            // -1 means nothing is being drawn, so this click starts a shape; any other value means
            // it ends the current one.
            if (iCurrentHotSpot == -1)
            {
                /// disable removal for duration of drawing
                foreach (DevComponents.DotNetBar.ButtonX btnRemove in removeButtons)
                {
                    // Removal is blocked while drawing, because deleting an item would shift the
                    // index being drawn.
                    btnRemove.Enabled = false;
                }

                /// extract the value in the name : transform "Ans3" into the number 3
                iCurrentHotSpot = System.Convert.ToInt32(btnClicked.Name.Substring(3));

                // Depends on Tag being set to the ColorBlock in AddButton.
                ColorBlock color = (btnClicked.Tag as ColorBlock);

                /// start drawing.
                _ctrl.StartShape(color.color, iCurrentHotSpot);

                /// disable all except for the button being clicked
                foreach (DevComponents.DotNetBar.ButtonX b in HotSpotButtonList)
                {
                    // Only the active button stays enabled, so a second shape cannot start before
                    // this one ends.
                    b.Enabled = ((b.Name == btnClicked.Name) ? true : false);
                }

                btnClicked.Text = ClientShell.getLanguagePhrase("End");
            }
            else
            {
                /// enable all the buttons when drawing finishes
                foreach (DevComponents.DotNetBar.ButtonX b in HotSpotButtonList)
                {
                    b.Enabled = true;
                }

                // The shape is ended before reading selectArea below, so the button label reflects
                // the finished outline.
                _ctrl.EndShape(iCurrentHotSpot);

                RecalcSaveAndReDrawAnswer();

                btnClicked.Text = ClientShell.getLanguagePhrase("Draw");

                PointF[] p=null;
                if (_answer.getAnswer(iCurrentHotSpot)!= null && _answer.getAnswer(iCurrentHotSpot).selectArea != null)
                {
                    p = _answer.getAnswer(iCurrentHotSpot).selectArea;
                }

                if (p != null && p.Length > 2)
                {
                    btnClicked.Text = ClientShell.getLanguagePhrase("ReDraw");
                }

                // Reset before removal is re-enabled, so the next click starts a new drawing.
                iCurrentHotSpot = -1;

                /// enable removal since finished drawing
                foreach (DevComponents.DotNetBar.ButtonX btnRemove in removeButtons)
                {
                    btnRemove.Enabled = true;
                }

                _ctrl.Invalidate();
            }
        }
        #endregion

        #region Component Designer generated code
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.Name = "EditPanelHotSpots2";
            this.Size = new System.Drawing.Size(172, 102);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
