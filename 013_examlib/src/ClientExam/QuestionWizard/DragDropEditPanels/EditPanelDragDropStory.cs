/*
 * Edits the fixed background items held in the drag-drop answer's Storyboard list. Each item gets
 * a row of three controls in the scroll panel: an image button, a text box and a remove button.
 * Each of the three is tagged with the item and the BACKGROUND draggable type, so the handlers can
 * find the item again. Adding an item, changing its text or choosing or clearing its image changes
 * the ItemLocation in place and then calls RecalcSaveAndReDrawAnswer, mostly through
 * ThreadedCorrectStoryRecalcSaveRedraw on a thread-pool thread. Removing an item deletes it from
 * the list and rebuilds every row through InitControls.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using ClientExam.QuestionEditors.DragDropUI;
using examlib.UserControls;
using System.Windows.Forms;
using System.Drawing;
using System.ComponentModel;
using examlib;
using DevComponents.DotNetBar;
using DraggableType = examlib.UserControls.Draggable.DraggableType;
namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropStory : EditPanelGenericAddAndScroll
    {
        #region variables
        /// <summary>
        /// Editor control that draws the answer; it is also the one switched to fixed-only view
        /// when this panel becomes visible.
        /// </summary>
        private ClientExam.QuestionEditors.DragDropUI.EditDragDropCtrl _ctrl;
        /// <summary>
        /// Answer whose Storyboard list this panel edits; the rows hold references to its
        /// ItemLocation objects, not copies.
        /// </summary>
        private examdata.client.examProperties.answers.DragDrop _answer;
        private System.ComponentModel.IContainer components = null;
        #endregion
        #region constructor

        public EditPanelDragDropStory(examdata.client.examProperties.answers.DragDrop answer, EditDragDropCtrl ctrl)
            : base(answer, ctrl)
        {
            _answer = answer;
            _ctrl = ctrl;

            this.InitializeComponent();
            // Reading Handle forces the window handle to exist before InitControls builds and adds
            // the rows.
            IntPtr h = this.Handle;
            this.DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Fixed Item");
            InitControls();
        }
        #endregion

        #region public methods
        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Background Items");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Background Images / Words");
        }

        public override void controlVisibleChanged()
        {
            if (Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add Any Background Words / Images (Optional),") + "\r\n" + ClientShell.getLanguagePhrase("Drag the Background Boxes (Green Outline) to the desired location.") + Environment.NewLine + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));
                // Runs only when the panel turns visible; hiding it leaves the view mode as it
                // was.
                _ctrl.ViewOnly(AnswerView.Fixed);
            }
        }

        #endregion


        #region protected methods
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            // c is both the count before adding and the index the new item gets, which
            // CreateControls(c) relies on below.
            int c = _answer.Storyboard.Count;

            // The limit counts Storyboard, UserAnswers and Answers but not CorrectAnswers, and is
            // checked before adding; with 30 + 20 + 20 = 70 one more item is still allowed, giving
            // 71.
            if (c + _answer.UserAnswers.Count + _answer.Answers.Count <= 70)
            {
                // The new item starts at the origin with the minimum size and a numbered default
                // text such as "Fixed Item3"; an ImageID of UInt32.MaxValue means no image, as
                // removeImage also uses it.
                ItemLocation il = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, String.Format("{0}{1}", ClientShell.getLanguagePhrase("Fixed Item"), c), UInt32.MaxValue);

                _answer.addStoryboard(il, c);
                // Queued work runs on a pool thread independently of the placement and redraw
                // steps that follow.
                ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectStoryRecalcSaveRedraw));

                // The list holds every item of the answer, the new one included, so its placement
                // is checked against all of them.
                List<ItemLocation> list = new List<ItemLocation>();
                list.AddRange(_answer.Answers);
                list.AddRange(_answer.UserAnswers);
                list.AddRange(_answer.CorrectAnswers);
                list.AddRange(_answer.Storyboard);

                // Each dimension grows to the parent's client area separately; a MinSize of
                // 400x300 with a 600x200 parent gives 600x300.
                Size minsize = _answer.MinSize;
                if (_ctrl.Parent != null)
                {
                    if (_ctrl.Parent.ClientRectangle.Width > minsize.Width)
                    {
                        minsize.Width = _ctrl.Parent.ClientRectangle.Width;
                    }
                    if (_ctrl.Parent.ClientRectangle.Height > minsize.Height)
                    {
                        minsize.Height = _ctrl.Parent.ClientRectangle.Height;
                    }
                }
                DrawingUtils.CorrectItemLocations(il, list, minsize);

                RecalcSaveAndReDrawAnswer();

                // CreateControls reads Storyboard[c], so the item must already be at that index;
                // element 1 of the result is the text box, which gets focus so the new text can be
                // typed at once.
                Control[] controls = CreateControls(c);

                scrollPnl.Controls.AddRange(controls);
                controls[1].Focus();
            }
            else
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        /// <summary>
        /// Builds three controls per item in list order, so the index in each control name matches
        /// the item's position in Storyboard.
        /// </summary>
        protected override List<Control> generateControls()
        {
            List<Control> controlRet = new List<Control>();

            int i = 0;
            foreach (ItemLocation itemLocation in _answer.Storyboard)
            {
                Control[] controls = CreateControls(i);

                controlRet.AddRange(controls);

                i++;
            }

            return controlRet;
        }

        /// <summary>
        /// Rows are laid out in two lines: odd indexes sit 35 pixels lower and each pair moves 206
        /// pixels right. Index 3 gives h = 35 and w = 206, so the button sits at (214, 38) plus the
        /// scroll offset.
        /// </summary>
        private Control[] CreateControls(int iListIndex)
        {
            ItemLocation itemLocation = _answer.Storyboard[iListIndex];
            ButtonX svPanel = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);
            svPanel.Name = String.Format("btnImage{0}", iListIndex);
            int h = 0, w = 0;
            int offset = 35;

            if (iListIndex % 2 == 1)
            {
                h = offset;
            }

            int increment = 206;
            w = iListIndex / 2 * increment;

            // Adding AutoScrollPosition, which is negative once scrolled, keeps new rows aligned
            // with rows already placed in a scrolled panel.
            svPanel.Location = new Point(8 + w + scrollPnl.AutoScrollPosition.X, 3 + h + scrollPnl.AutoScrollPosition.Y);
            svPanel.Size = new Size(42, 32);
            svPanel.TabStop = false;
            // Handlers read element 0 of this array to get the item back.
            svPanel.Tag = new object[] { itemLocation, DraggableType.BACKGROUND };

            ContextMenuStrip rightClickMenu = new ContextMenuStrip();
            ToolStripMenuItem menuItem = new ToolStripMenuItem();

            rightClickMenu.Items.AddRange(new ToolStripItem[] { menuItem });
            rightClickMenu.Size = new Size(153, 48);
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);

            menuItem.Size = new Size(152, 22);
            menuItem.Text = ClientShell.getLanguagePhrase("Remove");
            // The menu item carries the image button, so removeImage can reach the button and
            // through its tag the item.
            menuItem.Tag = svPanel;
            menuItem.Click += new EventHandler(removeImage);

            svPanel.ContextMenuStrip = rightClickMenu;

            // The image is loaded on a pool thread from the item's mass store, using the image ID,
            // the button and the store in that order.
            ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { itemLocation.ImageID, svPanel, itemLocation.MassStore });

            TextBox svTextBox = new TextBox();
            svTextBox.Name = String.Format("txt{0}", iListIndex);
            svTextBox.Location = new Point(svPanel.Right + 3, svPanel.Top);
            svTextBox.Size = new Size(128, 32);
            svTextBox.Text = itemLocation.Text;
            svTextBox.Tag = new object[] { itemLocation, DraggableType.BACKGROUND };
            svTextBox.LostFocus += new EventHandler(txt_LostFocus);
            svTextBox.DoubleClick += new EventHandler(txt_DoubleClick);
            svTextBox.KeyDown += new KeyEventHandler(txt_KeyDown);

            // Clicking the image button opens the picture dialog; right-clicking it offers removal
            // of the image.
            svPanel.Click += new EventHandler(btnImage_Click);

            ButtonX svButtonRemove = new ButtonX();
            svButtonRemove.ColorTable = DevComponents.DotNetBar.eButtonColor.BlueWithBackground;
            svButtonRemove.Name = String.Format("rem{0}", iListIndex);
            svButtonRemove.Tag = new object[] { itemLocation, DraggableType.BACKGROUND };
            svButtonRemove.Location = new Point(svTextBox.Right + 3, svPanel.Top);
            svButtonRemove.Size = new Size(32, 32);
            svButtonRemove.TabStop = false;
            svButtonRemove.Image = Properties.Resources.DeleteImage;
            svButtonRemove.Click += new EventHandler(btnRemove_Click);

            return new Control[] { svPanel, svTextBox, svButtonRemove };
        }



        /// <summary>
        /// Closes the context menu as soon as the mouse leaves it.
        /// </summary>
        void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            (sender as ContextMenuStrip).Hide();
        }

        /// <summary>
        /// Clears only the item's image and keeps the item; nothing happens if the item already has
        /// no image.
        /// </summary>
        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem sv = sender as ToolStripMenuItem;

            if (sv != null)
            {
                ButtonX svPanel = sv.Tag as ButtonX;

                if (svPanel != null)
                {
                    ItemLocation svItemLocation = null;
                    if (svPanel.Tag != null)
                    {
                        object[] os = (object[])svPanel.Tag;
                        svItemLocation = os[0] as ItemLocation;

                        if (svItemLocation != null && svItemLocation.ImageID != UInt32.MaxValue)
                        {
                            svItemLocation.ImageID = UInt32.MaxValue;

                            // Loading with the no-image ID resets the button's picture, and the
                            // button text then invites adding one.
                            ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { svItemLocation.ImageID, svPanel, svItemLocation.MassStore });
                            svPanel.Text = ClientShell.getLanguagePhrase("Add Image");
                            ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectStoryRecalcSaveRedraw));
                        }
                    }
                }
            }

        }

        private void txt_DoubleClick(object sender, EventArgs e)
        {
            TextBox svTextBox = sender as TextBox;
            if (svTextBox != null)
            {
                svTextBox.SelectAll();
            }
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            ButtonX svButtonRemove = sender as ButtonX;

            if (svButtonRemove != null)
            {
                if (svButtonRemove.Tag != null)
                {
                    object[] os = (object[])svButtonRemove.Tag;
                    ItemLocation svItemLocation = os[0] as ItemLocation;

                    removeStoryItem(svItemLocation);
                }
            }
        }

        /// <summary>
        /// Matches by Location value, not by reference, so when two items share a point the earlier
        /// one in the list is removed. With no match nothing is removed but the answer is still
        /// recalculated and every row rebuilt.
        /// </summary>
        internal void removeStoryItem(ItemLocation it)
        {
            int idxtoremove = -1;

            for (int i = 0; i < _answer.Storyboard.Count; i++)
            {
                if (_answer.Storyboard[i].Location == it.Location)
                {
                    idxtoremove = i;
                    break;
                }
            }

            if (idxtoremove > -1)
            {
                _answer.Storyboard.RemoveAt(idxtoremove);
            }
            RecalcSaveAndReDrawAnswer();
            // Rebuilding is needed because indexes in the control names and the two-row layout
            // shift after a removal.
            InitControls();
        }

        private void txt_KeyDown(object sender, KeyEventArgs e)
        {
            DrawingUtils.handleCmdKeys(sender, e);

            // Return moves focus to the parent, which fires txt_LostFocus and so commits the typed
            // text.
            if (e.KeyCode == Keys.Return)
            {
                TextBox sv = sender as TextBox;

                if (sv != null)
                {
                    sv.Parent.Focus();
                }
            }
        }

        private void txt_LostFocus(object sender, EventArgs e)
        {
            TextBox svTextBox = sender as TextBox;

            if (svTextBox != null)
            {
                if (svTextBox.Tag != null)
                {
                    object[] os = (object[])svTextBox.Tag;
                    ItemLocation svItemLocation = os[0] as ItemLocation;

                    if (svItemLocation != null)
                    {
                        // Only a real change starts the resize and save, so tabbing through
                        // unchanged boxes does no work.
                        if (svItemLocation.Text != svTextBox.Text)
                        {
                            svItemLocation.Text = svTextBox.Text;
                            ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectStoryRecalcSaveRedraw));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Picks a picture attachment for the item behind the clicked image button; the local name
        /// svButtonRemove refers to that image button.
        /// </summary>
        private void btnImage_Click(object sender, EventArgs e)
        {
            ButtonX svButtonRemove = sender as ButtonX;

            if (svButtonRemove != null)
            {
                if (svButtonRemove.Tag != null)
                {
                    object[] os = (object[])svButtonRemove.Tag;
                    ItemLocation svItemLocation = os[0] as ItemLocation;

                    if (svItemLocation != null)
                    {
                        EditAttachSelectDialog dlg = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.Picture);
                        // Reading Handle creates the dialog's window before ShowDialog.
                        IntPtr h = dlg.Handle;

                        if (dlg.ShowDialog(this) == DialogResult.OK)
                        {
                            // On OK the chosen file ID replaces the item's image and the button
                            // text is cleared so the picture alone shows; cancel leaves the item
                            // as it was.
                            svItemLocation.ImageID = dlg.FileID;

                            ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetPanelImageThreaded), new object[] { svItemLocation.ImageID, svButtonRemove, svItemLocation.MassStore });
                            svButtonRemove.Text = "";
                            ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectStoryRecalcSaveRedraw));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Pool-thread callback: resizes the storyboard items for the answer's font family and
        /// size, passing null as the first argument, then recalculates, saves and redraws the
        /// answer.
        /// </summary>
        private void ThreadedCorrectStoryRecalcSaveRedraw(object obj)
        {
            DrawingUtils.CorrectSizes(null, _answer.Storyboard, DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));

            RecalcSaveAndReDrawAnswer();
        }
        #endregion


        /// <summary>
        /// Disposes the designer container only on an explicit dispose, then lets the base class
        /// release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }

        #endregion
    }

}
