using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using System.Threading;

using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;

using examdata.client.examProperties;
using examdata.client.examProperties.answers;

using examlib;
using examlib.Usercontrols;
using examlib.UserControls;

using ClientExam.QuestionEditors.MatchUI;

namespace ClientExam.QuestionWizard.MatchEditPanels
{
    /// <summary>
    /// Edit Panel for Match Items
    /// </summary>
    public class EditPanelMatchItems : EditPanelGenericAddAndScroll
    {
        #region Private Members
        Match _answer;
        EditMatchCtrl _ctrl;
        private System.ComponentModel.IContainer components;
        #endregion
        #region Initialization

        /// <summary>
        /// Creates <c>EditPanelMatchItems</c>.
        /// </summary>
        /// <param name="answer">The item that us being used to hold all this information.</param>
        public EditPanelMatchItems(Match answer, EditMatchCtrl ctrl)
            : base(answer, ctrl)
        {
            //Create instance of Designer uninitialized components
            InitializeComponent();

            _ctrl = ctrl;
            _answer = answer;

            IntPtr h = Handle;

            DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Item");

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
                InfoLabelText(ClientShell.getLanguagePhrase("Add All Answers, and set the words / images for them,") + 
                    "\r\n" +
                    ClientShell.getLanguagePhrase("Drag each item to desired Location") + Environment.NewLine +                    
                    ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')"));
                _ctrl.ViewOnly(AnswerView.Items);
            }
        }

        #region Button Clicked Events
        /// <summary>
        /// Used when user clicks on the 'Add Button' to create and display
        /// a button they can then modify.
        /// </summary>
        /// <param name="sender">The sender of the object.</param>
        /// <param name="e">Event arguments</param>
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            /// Determines the new spot for the button
            int idx = _answer.Answers.Count;
            // Same cap as hotspots: indexes 0 to 70, at most 71 items.
            if (idx <= examdata.StaticValues.MaxItems)
            {
                // A new item starts at the origin, 32x32, with its index as text. uint.MaxValue is
                // the no-image marker used in removeImage.
                ItemLocation newItem = new ItemLocation(_answer.massStore, new Point(0,0),examdata.StaticValues.ItemMinSize,
                    String.Format("{0}", idx), uint.MaxValue);

                /// adds a new item with defualt values
                _answer.addAnswer(newItem, idx);
                
                // Sizes are recalculated on this thread before the position is corrected below,
                // so the two never run at the same time.
                ThreadedCorrectRecalcSaveRedraw(null);

                /// recalculate question editor size to work out the minimum size to apply
                /// the item for this
                Size sizeMin = _answer.MinSize;
                // The minimum size grows to the editor's visible area, so the new item can be
                // placed anywhere on screen, not just within the content size.
                if (null != _ctrl.Parent && _ctrl.Parent.ClientRectangle.Width > sizeMin.Width)
                {
                    sizeMin.Width = _ctrl.Parent.ClientRectangle.Width;
                }
                if (null != _ctrl.Parent && _ctrl.Parent.ClientRectangle.Height > sizeMin.Height)
                {
                    sizeMin.Height = _ctrl.Parent.ClientRectangle.Height;
                }

                DrawingUtils.CorrectItemLocations(newItem, _answer.Answers, sizeMin);

                RecalcSaveAndReDrawAnswer();

                Control[] arr = AddButton(idx);
                scrollPnl.Controls.AddRange(arr);
                // arr[1] is the text box, so the author can type the new item's text straight
                // away.
                arr[1].Focus();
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
        protected override List<Control> generateControls()
        {
            List<Control> cols = new List<Control>();
            int i = 0;
            foreach (ItemLocation itm in _answer.Answers)
            {
                cols.AddRange(AddButton(i));
                i++;
            }

            return cols;
        }

        /// <summary>
        /// Creates a control group to add to the panel based on the given item to add.
        /// </summary>
        /// <param name="idx">The answer index to use in creating new controls.</param>
        /// <returns>The newly created controls.</returns>
        public Control[] AddButton(int idx)
        {
            ItemLocation itm = _answer.Answers[idx];
            
            /// Like a game of pop-it, the buttons will be added two at a time, diagonally symetric
            /// Find where to put the panel and add it.
            int iYPos = 0;
            int iXPos = 0;

            if (idx % 2 == 1)
                iYPos = 35;
            else
                iYPos = 0;

            // Column width is 206 px: image button 42, text box 131, remove button 32, plus the
            // gaps.
            iXPos = (idx / 2) * 206;

            DevComponents.DotNetBar.ButtonX btn = DrawingUtils.createPanelButton( 
                examdata.Theme.PanelDefaultBackColor);

            // The index is stored in Tag for every control in the group; a removal rebuilds all of
            // them so the indexes stay correct.
            btn.Tag = idx;
            btn.Location = new Point(iXPos + 8 + scrollPnl.AutoScrollPosition.X, iYPos + 3 + scrollPnl.AutoScrollPosition.Y);
            btn.Size = new  Size(42, 32);

            /// add right click options to the newly added buttons
            ContextMenuStrip cms = new ContextMenuStrip();
            
            ToolStripMenuItem menuItemClear = new ToolStripMenuItem();
            cms.Items.AddRange(new ToolStripItem[] { menuItemClear });
            cms.Size = new Size(153, 48);
            menuItemClear.Size = new Size(152, 22);
            menuItemClear.Text =ClientShell.getLanguagePhrase("Remove");
            menuItemClear.Tag = btn;
            menuItemClear.Click += new EventHandler(removeImage);

            btn.ContextMenuStrip = cms;

            /// changes the image on the button async so that the gui isn;t waiting
            /// to load until the model queries the database
            /// This breaks the model a little because the access to the database is done
            /// from a thread that is not the creator of the database connection
            /// had to add something into massstore to ensure there was no conflict.
            ThreadPool.QueueUserWorkItem(new WaitCallback(examlib.Usercontrols.DrawingUtils.SetPanelImageThreaded),
                new object[]{itm.ImageID,btn,_answer.massStore});
            
            btn.Click += new EventHandler(btnImage_Click);

            TextBox txt = new TextBox();
            txt.Location = new Point(btn.Right + 3, btn.Top);
            txt.Size = new Size(32+51+48, 32);
            txt.Tag = idx;
            txt.Text = _answer.Answers[idx].Text;
            txt.TextChanged += new EventHandler(txt_TextChanged);

            DevComponents.DotNetBar.ButtonX removeBtn = new DevComponents.DotNetBar.ButtonX();
            removeBtn.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            removeBtn.Size = new Size(32, 32);
            removeBtn.Location = new Point(txt.Right + 3, btn.Top);
            removeBtn.Tag = idx;
            removeBtn.Image = ClientExam.Properties.Resources.DeleteImage;
            removeBtn.Click += new EventHandler(btnRemove_Click);            

            return new Control[] { btn, txt, removeBtn };
        }

        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem item = sender as ToolStripMenuItem;
            if (null != item)
            {
                ButtonX btn = item.Tag as ButtonX;
                if (null != btn && btn.Tag is Int32)
                {
                    int idx = (Int32)btn.Tag;
                    // Guards against a negative index before the list is read.
                    if (idx > -1)
                    {
                        /// remove image from the item.
                        ItemLocation itm = _answer.Answers[idx];
                        // Clearing an item that has no image is skipped, so no reload or redraw is
                        // queued.
                        if (itm.ImageID != uint.MaxValue)
                        {
                            itm.ImageID = uint.MaxValue;
                            ThreadPool.QueueUserWorkItem(new WaitCallback(examlib.Usercontrols.DrawingUtils.SetPanelImageThreaded),
                                new object[] { itm.ImageID, btn, _answer.massStore });
                            ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectRecalcSaveRedraw));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Stores the newly typed text into the item.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void txt_TextChanged(object sender, EventArgs e)
        {
            TextBox txt = sender as TextBox;
            if (null != txt && txt.Tag is Int32)
            {
                int idx = (Int32)txt.Tag;
                // Every keystroke writes to the model and queues a recalculation.
                _answer.Answers[idx].Text = txt.Text;
                ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectRecalcSaveRedraw));
            }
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

                /// remove ids from the correct answer list
                /// If there was a way to handle pointers I would make the
                /// list just remove the pointer the _answer.CorrectedAnswers list held
                /// and all our troubles would be worth more than peanuts.
                List<int> indexArray = new List<int>();
                int i = 0;
                foreach (Match.MatchPair pair in _answer.CorrectAnswers)
                {
                    // Collects every correct link that touches the removed item, at either end.
                    if (pair.To == idx || pair.From == idx)
                    {
                        indexArray.Add(i);
                    }
                    i++;
                }
                /// sort backwards, so that removing items doesn't invalidate
                /// the current list
                indexArray.Sort(new utils.SortBackwardsComparer());

                foreach (int j in indexArray)
                {
                    _answer.CorrectAnswers.RemoveAt(j);
                }

                /// since the list will be shortened by 1 at the current index, correct
                /// the numbers of any following items 
                foreach (Match.MatchPair pair in _answer.CorrectAnswers)
                {
                    // Every link to a later item moves down one so it still points at the same
                    // item once the list shrinks.
                    if (pair.To > idx) pair.To--;
                    if (pair.From > idx) pair.From--;
                }

                // The item is removed only after the links are renumbered, because the renumbering
                // compares against idx.
                _answer.Answers.RemoveAt(idx);
                InitControls();

                ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectRecalcSaveRedraw));
            }
        }

        /// <summary>
        /// Used when browsing for an Image.
        /// </summary>
        /// <param name="sender">Object sending the event.</param>
        /// <param name="e">Event Arguments object.</param>
        private void btnImage_Click(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            if (null != btn && btn.Tag is Int32)
            {
                int idx = (Int32)btn.Tag;
                EditAttachSelectDialog mediaDialog = new EditAttachSelectDialog(this, _answer.massStore, AttachmentType.IMAGE);
                // The dialog handle is created before ShowDialog, the same pattern the panels use.
                IntPtr h = mediaDialog.Handle;
                if (mediaDialog.ShowDialog() == DialogResult.OK)
                {
                    // The chosen file ID is written to the model before the image load is queued,
                    // so the thread reads the new value.
                    _answer.Answers[idx].ImageID = mediaDialog.FileID;
                    ThreadPool.QueueUserWorkItem(new WaitCallback(examlib.Usercontrols.DrawingUtils.SetPanelImageThreaded), 
                        new object[] { _answer.Answers[idx].ImageID, btn, _answer.massStore });
                    ThreadPool.QueueUserWorkItem(new WaitCallback(ThreadedCorrectRecalcSaveRedraw));
                }
            }
        }

        /// <summary>
        /// Recalculates the sizes of the given answers using the current fonts,
        /// then saves and redraws the answer.
        /// </summary>
        private void ThreadedCorrectRecalcSaveRedraw(object obj)
        {
            /// correct the sizes
            DrawingUtils.CorrectSizes(_answer.Answers, null,
                DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));

            /// tell everyone this item has changed.
            RecalcSaveAndReDrawAnswer();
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
            components = new System.ComponentModel.Container();
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        }
        #endregion
    }
}
