/*
 * Provides the wizard panel that lists a drag-and-drop question's answer options. Each answer is
 * shown as a row with an image button, a text box and a remove button, and the panel keeps the
 * question data in step with edits made there. Each row's controls carry the row's ItemLocation in
 * their Tag, and every handler reads it back from element 0 to change that entry. A change to an
 * answer's text or image is copied onto matching CorrectAnswers, and removing an answer removes
 * the matching CorrectAnswers. After each change, sizes are recalculated and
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

using examlib;
using examlib.Usercontrols;
using examlib.UserControls;
using examlib.UserControls.Draggable;

using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

using ClientExam;

using DevComponents.DotNetBar;

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropAnswers : EditPanelGenericAddAndScroll
    {
        /// <summary>
        /// The shared drag-drop editor. Its Parent's client area widens the placement area for a
        /// new answer, and it is told which view to use when this panel becomes visible.
        /// </summary>
        private QuestionEditors.DragDropUI.EditDragDropCtrl _ctrl;
        /// <summary>
        /// The question being edited. Answers holds the rows this panel shows, while UserAnswers,
        /// CorrectAnswers and Storyboard are read for limits and overlap, and CorrectAnswers are
        /// also updated to follow answer edits.
        /// </summary>
        private DragDrop _answer;
        System.ComponentModel.IContainer components;


        public EditPanelDragDropAnswers(DragDrop answer, QuestionEditors.DragDropUI.EditDragDropCtrl ctrl)
            : base(answer, ctrl)
        {
            _answer = answer;
            _ctrl = ctrl;

            InitializeComponent();
            // Reading Handle forces the window handle to exist before InitControls builds the
            // rows.
            _ = this.Handle;

            this.DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Answer Option");

            InitControls();
        }


        /// <summary>
        /// Runs on every visibility change but acts only when the panel becomes visible. It sets
        /// the three-line instruction text and switches the editor control to its Answers view.
        /// </summary>
        public override void controlVisibleChanged()
        {
            if (this.Visible)
            {
                this.InfoLabelText(ClientShell.getLanguagePhrase("Add All Possible Answer Options,") + "\r\n" + ClientShell.getLanguagePhrase("Drag the Answers (Black Outline) to the desired location.") + Environment.NewLine + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));


                _ctrl.ViewOnly(QuestionEditors.DragDropUI.AnswerView.Answers);
            }
        }


        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }


        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add and Edit Answers");
        }


        /// <summary>
        /// Adds one answer, sizes it and moves it clear of other items. It then appends that
        /// answer's three row controls to the scroll panel instead of rebuilding every row.
        /// </summary>
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            int cnt = _answer.Answers.Count;

            // The limit counts Answers, UserAnswers and Storyboard; CorrectAnswers are left out of
            // the count.
            if (cnt + _answer.UserAnswers.Count + _answer.Storyboard.Count <= StaticValues.MaxItems)
            {
                // The new item starts at the origin with the minimum size and no image
                // (uint.MaxValue). With two existing answers, its label is "Answer 3" and it is
                // added at index 2.
                ItemLocation itLoc = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, String.Format("{0} {1}", ClientShell.getLanguagePhrase("Answer"), (cnt + 1)), uint.MaxValue);
                _answer.addAnswer(itLoc, cnt);
                // Sizes are recalculated on this thread before the position is corrected below.
                ThreadCorrectSizesRecalcSaveRedraw(null);

                // Every item of the question, the new one included, is collected so the new
                // position overlaps none of them.
                List<ItemLocation> lstDontConflict = new List<ItemLocation>(_answer.Answers);
                lstDontConflict.AddRange(_answer.UserAnswers);
                lstDontConflict.AddRange(_answer.CorrectAnswers);
                lstDontConflict.AddRange(_answer.Storyboard);

                // The target area is MinSize widened to the parent's client area in each
                // dimension. For example, a MinSize of 400 by 300 with a 600 by 250 parent gives
                // 600 by 300.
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
                // cnt is the index the new answer was added at, so its row takes the next slot in
                // the grid.
                Control[] ctrls = CreateControls(cnt);
                scrollPnl.Controls.AddRange(ctrls);
                // Element 1 is the text box, so the cursor lands in the new answer's label.
                ctrls[1].Focus();
            }
            else
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
        }


        /// <summary>
        /// Builds a row of three controls for each entry of Answers, in list order. Each answer's
        /// index sets its position and its control names.
        /// </summary>
        protected override List<Control> generateControls()
        {
            List<Control> lstCtrls = new List<Control>();

            int cnt = 0;
            foreach (ItemLocation itLoc in _answer.Answers)
            {
                Control[] ctrls = CreateControls(cnt);

                lstCtrls.AddRange(ctrls);

                cnt++;
            }

            return lstCtrls;
        }


        /// <summary>
        /// Lays out one row for Answers[iListIndex] in a two-row grid. Even indexes sit at y 3 and
        /// odd ones 35 px lower, and each pair of indexes moves 206 px right. For index 4, ulX = 4
        /// / 2 * 206 = 412, so the button sits at x 420, y 3 before the scroll offset is added.
        /// </summary>
        private Control[] CreateControls(int iListIndex)
        {
            ItemLocation itLoc = _answer.Answers[iListIndex];

            // Create Button
            ButtonX btn = DrawingUtils.createPanelButton(Theme.PanelDefaultBackColor);
            btn.Name = "btnImage" + iListIndex;
            int ulX = 0;
            int ulY = 0;
            if (iListIndex % 2 == 1)
                ulY = 35;

            ulX = iListIndex / 2 * 206;
            // Adding AutoScrollPosition keeps a new row aligned with the others when the panel has
            // been scrolled away from its origin.
            btn.Location = new Point(ulX + 8 + scrollPnl.AutoScrollPosition.X, ulY + 3 + scrollPnl.AutoScrollPosition.Y);
            btn.Size = new Size(42, 32);
            btn.TabStop = false;
            // The Tag holds the model item and its type. Handlers read element 0 and edit that
            // ItemLocation directly, so the edit lands on the entry in Answers.
            btn.Tag = new Object[] { itLoc, DraggableType.ANSWER };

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
            // The button's image is loaded on the thread pool, so the row can appear before its
            // picture does.
            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new Object[] { itLoc.ImageID, btn, itLoc.MassStore });

            // Create textbox
            TextBox txt = new TextBox();
            txt.Name = "txt" + iListIndex;
            // The text box and remove button are placed from the button's edges, so all three stay
            // in the same row.
            txt.Location = new Point(btn.Right + 3, btn.Top);
            txt.Size = new Size(128, 32);
            txt.Text = itLoc.Text;
            txt.Tag = new Object[] { itLoc, DraggableType.ANSWER };
            txt.LostFocus += txt_LostFocus;
            txt.DoubleClick += txt_DoubleClick;
            txt.KeyDown += txt_KeyDown;
            btn.Click += btnImage_Click;

            // Remove button
            ButtonX btnRemove = new ButtonX();
            btnRemove.ColorTable = eButtonColor.OrangeWithBackground;
            btnRemove.Name = "rem" + iListIndex;
            btnRemove.Tag = new Object[] { itLoc, DraggableType.ANSWER };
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


        // Remove an image method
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
                            // Only an item that has an image (anything other than uint.MaxValue)
                            // is changed; choosing Remove on an item with no image does nothing.
                            if (itLoc.ImageID != uint.MaxValue)
                            {
                                // Any correct answers set to same image get set to "no image" also
                                foreach (ItemLocation cInLoc in _answer.CorrectAnswers)
                                {
                                    if (cInLoc.ImageID == itLoc.ImageID)
                                        cInLoc.ImageID = uint.MaxValue;
                                }

                                // The answer's own ImageID is cleared after the loop, because the
                                // loop compares CorrectAnswers against its old value.
                                itLoc.ImageID = uint.MaxValue;
                                
                                btn.Text = ClientShell.getLanguagePhrase("Add Image");
                                btn.Image = null;

                                // Sizes are recalculated for the item without an image, and the
                                // handler returns without waiting for that work.
                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadCorrectSizesRecalcSaveRedraw));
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

                    removeAnswerItem(itLoc);
                }
            }
        }


        // Remove answer item method
        internal void removeAnswerItem(ItemLocation it)
        {
            // The answer is found by an equal Location, not by reference, and only the first match
            // is removed. If nothing matches, Answers is left as it is.
            int iLocInd = -1;

            for (int ii = 0; ii < _answer.Answers.Count; ii++)
            {
                if (_answer.Answers[ii].Location == it.Location)
                {
                    iLocInd = ii;
                    break;
                }

            }

            if (iLocInd > -1)
                _answer.Answers.RemoveAt(iLocInd);


            // Delete any matching items from CorrectAnswers list.
            List<int> deletes = new List<int>();
            // A correct answer matches when both its Text and its ImageID equal those of the
            // removed answer. A removed answer with empty text and no image deletes nothing here.
            for (int ii = 0; ii < _answer.CorrectAnswers.Count; ii++)
            {
                if (_answer.CorrectAnswers[ii].Text == it.Text && _answer.CorrectAnswers[ii].ImageID == it.ImageID)
                {
                    // Only queue up deletes on non-empty ones.
                    if (!String.IsNullOrEmpty(it.Text) || it.ImageID != uint.MaxValue)
                        deletes.Add(ii);
                }
            }

            if (deletes.Count > 0)
            {
                // Deleting from the highest index down keeps the remaining indexes valid. For
                // example, matches at 1 and 3 remove 3 first, then 1.
                deletes.Reverse();
                foreach (int d in deletes)
                {
                    _answer.CorrectAnswers.RemoveAt(d);
                }
            }

            RecalcSaveAndReDrawAnswer();
            // Rows are rebuilt through InitControls, as in the constructor, rather than by
            // removing only the deleted row's controls.
            InitControls();
        }


        // Handles the command keys
        private void txt_KeyDown(object sender, System.Windows.Forms.KeyEventArgs e)
        {
            // Return moves focus to the parent, which raises LostFocus on the text box and so
            // commits the typed text.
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
                        // Leaving the box without changing its text skips both the cascade and the
                        // recalculation.
                        if (itLoc.Text != txt.Text)
                        {
                            // Every correct answer that uses the old answer text gets converted to the new text also
                            for (int ii = 0; ii < _answer.CorrectAnswers.Count; ii++)
                            {
                                if (_answer.CorrectAnswers[ii].Text == itLoc.Text)
                                {
                                    _answer.CorrectAnswers[ii].Text = txt.Text;
                                }
                            }

                            // The answer's text is updated only after the loop, since the loop
                            // matches CorrectAnswers against the old text.
                            itLoc.Text = txt.Text;
                            System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadCorrectSizesRecalcSaveRedraw));
                        }
                    }
                }
            }
        }


        // Handle image click event
        private void btnImage_Click(object sender, EventArgs e)
        {
            ButtonX btn = sender as ButtonX;
            if (btn != null)
            {
                ItemLocation itLoc = null;
                if (btn.Tag != null)
                {
                    Object[] oTag = (Object[])btn.Tag;
                    itLoc = oTag[0] as ItemLocation;

                    if (itLoc != null)
                    {
                        // Reading Handle creates the dialog's window handle before it is shown
                        // modally.
                        EditAttachSelectDialog frm = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.IMAGE);
                        _ = frm.Handle;
                        if (frm.ShowDialog(this) == System.Windows.Forms.DialogResult.OK)
                        {
                            // Picking the file the answer already has changes nothing.
                            if (itLoc.ImageID != frm.FileID)
                            {
                                // Change any correct answers that use the same image
                                foreach (ItemLocation cInLoc in _answer.CorrectAnswers)
                                {
                                    // A correct answer with no image takes the new image when its
                                    // text matches the answer's. One that has an image takes the
                                    // new image when it shares the answer's old image. For
                                    // example, answer "Cat" with no image gets file 7: a correct
                                    // answer "Cat" with no image also gets 7, while one with its
                                    // own image keeps it.
                                    if (cInLoc.ImageID == uint.MaxValue)
                                    {
                                        if (cInLoc.Text == itLoc.Text)
                                            cInLoc.ImageID = frm.FileID;
                                    }
                                    else if (cInLoc.ImageID == itLoc.ImageID)
                                        cInLoc.ImageID = frm.FileID;                                    
                                }
                                itLoc.ImageID = frm.FileID;
                                // Clearing the text leaves the button showing only the image
                                // loaded next.
                                btn.Text = "";

                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(DrawingUtils.SetPanelImageThreaded), new Object[] { itLoc.ImageID, btn, itLoc.MassStore });
                                System.Threading.ThreadPool.QueueUserWorkItem(new System.Threading.WaitCallback(this.ThreadCorrectSizesRecalcSaveRedraw));
                            }
                        }
                    }
                }
            }
        }


        // Recalc the Labelset for legitimate sizes.
        private void ThreadCorrectSizesRecalcSaveRedraw(Object obj)
        {
            // Answers, UserAnswers and CorrectAnswers are sized together in the question's font;
            // Storyboard items are not part of this list.
            List<ItemLocation> iLocs = new List<ItemLocation>(_answer.Answers);
            iLocs.AddRange(_answer.UserAnswers);
            iLocs.AddRange(_answer.CorrectAnswers);
            DrawingUtils.CorrectSizes(iLocs, null, DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));
            RecalcSaveAndReDrawAnswer();
        }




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
