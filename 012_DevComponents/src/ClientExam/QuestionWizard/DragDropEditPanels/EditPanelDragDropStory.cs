/*
 * Provides the wizard panel for a drag-and-drop question's background items, listing each
 * Storyboard entry as a row with an image button, a text box and a remove button. Each control's
 * Tag carries the row's ItemLocation, which the handlers edit directly when its text or image
 * changes or the item is removed. Edits here change only Storyboard entries and never touch
 * CorrectAnswers. After a change, the Storyboard items are resized in the question's font and
 * RecalcSaveAndReDrawAnswer is called: on the thread pool for text and image edits, and inline
 * when adding.
 */
using System;
using System.ComponentModel;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Imaging;

using DevComponents.DotNetBar;

using examlib.Usercontrols;
using examlib.UserControls;
using examlib.UserControls.Draggable;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropStory : EditPanelGenericAddAndScroll
    {
        /// <summary>
        /// The shared drag-drop editor. Its Parent's client area widens the placement area for new
        /// items, and it is switched to its Fixed view when this panel is shown.
        /// </summary>
        private QuestionEditors.DragDropUI.EditDragDropCtrl _ctrl;
        /// <summary>
        /// The question being edited. Only its Storyboard list is changed here, while the other
        /// lists are read for the item limit and for overlap.
        /// </summary>
        private DragDrop _answer;

        System.ComponentModel.IContainer components;

        public EditPanelDragDropStory(DragDrop answer, QuestionEditors.DragDropUI.EditDragDropCtrl ctrl)
            : base(answer, ctrl)
        {
            _answer = answer;
            _ctrl = ctrl;

            InitializeComponent();
            // Reading Handle forces the window handle to exist before InitControls builds the
            // rows.
            _ = this.Handle;

            this.DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Fixed Item");

            InitControls();
        }


        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Background Items");
        }


        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Background Images / Words");
        }


        /// <summary>
        /// Acts only when the panel becomes visible, setting the instruction text and the editor's
        /// Fixed view.
        /// </summary>
        public override void controlVisibleChanged()
        {
            if (this.Visible)
            {
                this.InfoLabelText(ClientShell.getLanguagePhrase("Add Any Background Words / Images (Optional),") + "\r\n" + ClientShell.getLanguagePhrase("Drag the Background Boxes (Green Outline) to the desired location.") + Environment.NewLine + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));


                _ctrl.ViewOnly(QuestionEditors.DragDropUI.AnswerView.Fixed);
            }
        }


        /// <summary>
        /// Adds one background item, sizes it and moves it clear of every other item. It then
        /// appends that item's row controls without rebuilding the other rows.
        /// </summary>
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            int cnt = _answer.Storyboard.Count;

            // The limit counts Storyboard, UserAnswers and Answers; CorrectAnswers are left out.
            if (cnt + _answer.UserAnswers.Count + _answer.Answers.Count <= StaticValues.MaxItems)
            {
                // Labels are zero-based with no space, so the first background item is "Fixed
                // Item0". It starts at the origin with the minimum size and no image.
                ItemLocation itLoc = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, String.Format("{0}{1}", ClientShell.getLanguagePhrase("Fixed Item"), cnt), uint.MaxValue);
                _answer.addStoryboard(itLoc, cnt);
                // Sizes are recalculated on this thread before the position is corrected below.
                ThreadedCorrectStoryRecalcSaveRedraw(null);

                // All items, the new one included, are gathered so the new item is placed where it
                // overlaps none of them.
                List<ItemLocation> lstDontConflict = new List<ItemLocation>(_answer.Answers);
                lstDontConflict.AddRange(_answer.UserAnswers);
                lstDontConflict.AddRange(_answer.CorrectAnswers);
                lstDontConflict.AddRange(_answer.Storyboard);

                // MinSize is widened to the parent's client area in each dimension. For example, a
                // MinSize of 400 by 300 with a parent of 350 by 500 gives 400 by 500.
                Size minsz = _answer.MinSize;
                if (_ctrl.Parent != null)
                {
                    if (_ctrl.Parent.ClientRectangle.Width > minsz.Width)
                        minsz.Width = _ctrl.Parent.ClientRectangle.Width;

                    if (_ctrl.Parent.ClientRectangle.Height > minsz.Height)
                        minsz.Height = _ctrl.Parent.ClientRectangle.Height;
                }
                DrawingUtils.CorrectItemLocations(itLoc, lstDontConflict, minsz);

                RecalcSaveAndReDrawAnswer();
                Control[] ctrls = CreateControls(cnt);
                scrollPnl.Controls.AddRange(ctrls);
                // Element 1 is the text box, so typing starts on the new item's label.
                ctrls[1].Focus();
            }
            else
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
        }


        /// <summary>
        /// Builds a row of three controls for each Storyboard entry in list order, passing the
        /// entry's index to CreateControls.
        /// </summary>
        protected override List<Control> generateControls()
        {
            List<Control> lstCtrls = new List<Control>();

            int cnt = 0;
            foreach (ItemLocation itLoc in _answer.Storyboard)
            {
                Control[] ctrls = CreateControls(cnt);

                lstCtrls.AddRange(ctrls);

                cnt++;
            }

            return lstCtrls;
        }


        /// <summary>
        /// Builds the three controls for Storyboard[iListIndex] and links each of them to that
        /// entry through its Tag.
        /// </summary>
        private Control[] CreateControls(int iListIndex)
        {
            ItemLocation itLoc = _answer.Storyboard[iListIndex];

            // Create Button
            ButtonX btn = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);
            btn.Name = "btnImage" + iListIndex;
            int ulX = 0;
            int ulY = 0;
            // Odd items go to the lower row, 35 px down, and each pair of items moves right 206 px:
            // index 3 goes to x = 214, y = 38, before the scroll offset.
            if (iListIndex % 2 == 1)
                ulY = 35;

            ulX = iListIndex / 2 * 206;
            // The scroll offset is added so a new row lines up with rows already in the scrolled
            // panel.
            btn.Location = new Point(ulX + 8 + scrollPnl.AutoScrollPosition.X, ulY + 3 + scrollPnl.AutoScrollPosition.Y);
            btn.Size = new Size(42, 32);
            btn.TabStop = false;
            // The Tag's type is BACKGROUND, and element 0 is the Storyboard entry the handlers
            // edit.
            btn.Tag = new Object[] { itLoc, DraggableType.BACKGROUND };

            // Context menu to delete the image.
            ContextMenuStrip mnStrp = new ContextMenuStrip();
            ToolStripMenuItem delItem = new ToolStripMenuItem();
            mnStrp.Items.AddRange(new ToolStripItem[] { delItem });
            mnStrp.Size = new Size(153, 48);
            mnStrp.MouseLeave += rightClickMenu_MouseLeave;
            delItem.Size = new Size(152, 22);
            delItem.Text = ClientShell.getLanguagePhrase("Remove");
            delItem.Tag = btn;
            delItem.Click += removeImage;

            btn.ContextMenuStrip = mnStrp;
            // The image loads on the thread pool, so the row can be shown before its picture.
            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new Object[] { itLoc.ImageID, btn, itLoc.MassStore });

            // Create textbox
            TextBox txt = new TextBox();
            txt.Name = "txt" + iListIndex;
            txt.Location = new Point(btn.Right + 3, btn.Top);
            txt.Size = new Size(128, 32);
            txt.Text = itLoc.Text;
            txt.Tag = new Object[] { itLoc, DraggableType.BACKGROUND };
            txt.LostFocus += txt_LostFocus;
            txt.DoubleClick += txt_DoubleClick;
            txt.KeyDown += txt_KeyDown;
            btn.Click += btnImage_Click;

            // Remove button
            ButtonX btnRemove = new ButtonX();
            btnRemove.ColorTable = eButtonColor.OrangeWithBackground;
            btnRemove.Name = "rem" + iListIndex;
            btnRemove.Tag = new Object[] { itLoc, DraggableType.BACKGROUND };
            btnRemove.Location = new Point(txt.Right + 3, btn.Top);
            btnRemove.Size = new Size(32, 32);
            btnRemove.TabStop = false;
            btnRemove.Image = Properties.Resources.DeleteImage;
            btnRemove.Click += btnRemove_Click;

            Control[] ctrls = { btn, txt, btnRemove };
            return ctrls;
        }


        // Right-Click menu mouse leave method
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            ((ContextMenuStrip)sender).Hide();
        }


        // Remove background image
        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem itm = sender as ToolStripMenuItem;
            if (itm != null)
            {
                ButtonX btn = itm.Tag as ButtonX;
                ItemLocation itLoc = null;
                if (btn != null)
                {
                    if (btn.Tag != null)
                    {
                        Object[] oTag = (Object[])btn.Tag;
                        itLoc = oTag[0] as ItemLocation;

                        if (itLoc != null)
                        {
                            // Only an item that has an image (not uint.MaxValue) is changed, and
                            // no CorrectAnswers are updated for background items.
                            if (itLoc.ImageID != uint.MaxValue)
                            {
                                itLoc.ImageID = uint.MaxValue;

                                // The button is passed to the image loader again, this time with
                                // the cleared ID.
                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new Object[] { itLoc.ImageID, btn, itLoc.MassStore });
                                btn.Text = ClientShell.getLanguagePhrase("Add Image");
                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadedCorrectStoryRecalcSaveRedraw));
                            }
                        }
                    }
                }
            }
        }


        // Select all text in a textbox method
        void txt_DoubleClick(object sender, EventArgs e)
        {
            TextBox txt = sender as TextBox;
            if (txt != null)
            {
                txt.SelectAll();
            }
        }


        // Handle event to remove answer box.
        private void btnRemove_Click(object sender, EventArgs e)
        {
            ButtonX btnRemove = sender as ButtonX;
            if (btnRemove != null)
            {
                if (btnRemove.Tag != null)
                {
                    Object[] oTag = (Object[])btnRemove.Tag;
                    ItemLocation itLoc = oTag[0] as ItemLocation;

                    removeStoryItem(itLoc);
                }
            }
        }


        // Remove Background image method
        internal void removeStoryItem(ItemLocation it)
        {
            // The item is found by an equal Location, and only the first match is removed. With no
            // match, Storyboard is unchanged, but the question is still recalculated and the rows
            // rebuilt.
            int iLocInd = -1;

            for (int ii = 0; ii < _answer.Storyboard.Count; ii++)
            {
                if (_answer.Storyboard[ii].Location == it.Location)
                {
                    iLocInd = ii;
                    break;
                }
            }

            if (iLocInd > -1)
                _answer.Storyboard.RemoveAt(iLocInd);

            RecalcSaveAndReDrawAnswer();
            // Rows are rebuilt through InitControls, as in the constructor, rather than by
            // removing only this row's controls.
            InitControls();
        }


        // Handles the command keys
        private void txt_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Return moves focus to the parent, which raises LostFocus and commits the typed text.
            DrawingUtils.handleCmdKeys(sender, e);

            if (e.KeyCode == Keys.Return)
            {
                TextBox txt = sender as TextBox;
                if (txt != null)
                {
                    txt.Parent.Focus();
                }
            }
        }


        // Point Label "Lostfocus" method.
        void txt_LostFocus(object sender, EventArgs e)
        {
            TextBox txt = sender as TextBox;
            if (txt != null)
            {
                if (txt.Tag != null)
                {
                    Object[] oTag = (Object[])txt.Tag;
                    ItemLocation itLoc = oTag[0] as ItemLocation;
                    if (itLoc != null)
                    {
                        // Unchanged text leaves the item alone and skips the recalculation.
                        if (itLoc.Text != txt.Text)
                        {
                            // Only this background item changes; no other list is matched against
                            // its old text.
                            itLoc.Text = txt.Text;
                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadedCorrectStoryRecalcSaveRedraw));
                        }
                    }
                }
            }
        }


        // Handle image click event (specifically for the background)
        private void btnImage_Click(object sender, EventArgs e)
        {
            ButtonX btn = sender as ButtonX;
            if (btn != null)
            {
                if (btn.Tag != null)
                {
                    Object[] oTag = (Object[])btn.Tag;
                    ItemLocation itLoc = oTag[0] as ItemLocation;

                    if (itLoc != null)
                    {
                        EditAttachSelectDialog frm = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.IMAGE);
                        _ = frm.Handle;
                        // The chosen file is applied even when it equals the current one, and no
                        // other item is updated.
                        if (frm.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
                        {
                            itLoc.ImageID = frm.FileID;

                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new Object[] { itLoc.ImageID, btn, itLoc.MassStore });
                            // Clearing the text leaves the button showing the image alone.
                            btn.Text = "";
                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadedCorrectStoryRecalcSaveRedraw));
                        }
                    }
                }
            }
        }


        // Recalc the Labelset for legitimate sizes.
        private void ThreadedCorrectStoryRecalcSaveRedraw(Object obj)
        {
            // Recalc the Labelset for legitimate sizes.
            DrawingUtils.CorrectSizes(null, _answer.Storyboard, DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));
            // Only Storyboard is resized, passed as the second argument with no first list; the
            // redraw runs after the sizes are set.
            RecalcSaveAndReDrawAnswer();
        }




        /// <summary>
        /// Disposes the designer container when one exists, then lets the base class dispose.
        /// </summary>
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
            this.components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }

    }
}
