/*
 * Builds the step where the items of an order/rank question are added, captioned and given images.
 * For each item, AddButton makes an image button, a caption box and a remove button, each tagged
 * with the item's index. The click and text handlers use that tag to find the item in _answer,
 * change it, then call the base class's save-and-redraw methods. Adding an item also adds matching
 * user and correct order entries, and removing one calls InitControls. Images are loaded on the
 * thread pool.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevComponents.DotNetBar;
using examlib.Usercontrols;
using System.Threading;

namespace ClientExam.QuestionWizard.OrderRankEditPanels
{
    using examdata.client.examProperties.answers;
    using examlib.UserControls;
    using ClientExam.QuestionEditors.OrderRankUI;

    public partial class EditPanelOrderItems : EditPanelGenericAddAndScroll
    {
        /// <summary>
        /// Side length in pixels of the square image buttons; it also sets the row height and
        /// column spacing in AddButton.
        /// </summary>
        private readonly int makeButtonSize = 40;
        private EditOrderRankCtrl _ctrl;
        private OrderRank _answer;

        public EditPanelOrderItems(OrderRank answer, EditOrderRankCtrl ctrl)
            :base(answer, ctrl)
        {
            // Both fields are set before InitControls is called, because generateControls and the
            // handlers read them.
            _ctrl = ctrl;
            _answer = answer;

            InitializeComponent();
		
            // Reading Handle forces the window handle to be created here.
            IntPtr p = this.Handle;
		
            this.DoubleBuffered = true;

            btnAdd.Text = ClientShell.getLanguagePhrase("Add Order");

            InitControls();
        }

        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Add Answers");
        }

        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Add or Edit Answers");
        }

        public override void controlVisibleChanged()
        {
            if (this.Visible)
            {
                InfoLabelText(ClientShell.getLanguagePhrase("Add all the answers, and set the words / images for them"));
                _ctrl.ViewOnly(AnswerView.Items);
            }
        }

        #region implementing overrides
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            if (_answer.AnswerCount < examdata.StaticValues.MaxItems)
            {
                // Read before addAnswer, x is the index the new item receives: with three items it
                // is 3, and the caption starts as "3".
                int x = _answer.AnswerCount;
                // An ImageID of uint.MaxValue is the no-image value; removeImage sets the same
                // value back.
                _answer.addAnswer(new Item(_answer.massStore, string.Format("{0}", x), uint.MaxValue));
                // Both the user order and the correct order get an entry pairing x with x for the
                // new item.
                _answer.addUserAnswer(x, x);

                _answer.addCorrectAnswer(x, x);

                RecalcSaveAndReDrawAnswer();
                Control[] btns = AddButton(x);
                scrollPnl.Controls.AddRange(btns);
                // Focus goes to the caption box, the second of the three controls AddButton
                // returns.
                btns[1].Focus();
            }
            else
            {
                DevComponents.DotNetBar.MessageBoxEx.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        /// <summary>
        /// Builds the controls for every item in index order; with no items the list is empty.
        /// </summary>
        protected override List<Control> generateControls()
        {
            List<Control> cList = new List<Control>();

            for (int i = 0; i < _answer.AnswerCount; ++i)
            {
                cList.AddRange(AddButton(i));
            }
            return cList;
        }

        private Control[] AddButton(int idx)
        {
            Item item = _answer.getAnswer(idx);
            int top = 0;
            int left = 0;

            // Odd indices go in the second row, 43 pixels down, so items fill two rows column by
            // column.
            if ((idx % 2) == 1)
            {
                top = this.makeButtonSize+3;
            }
            // Each pair of items shares a column, 120 pixels apart, offset by 28. Index 3 is
            // column 1, so left is 148, and with the extra 8 and 3 below, the button sits at (156,
            // 46) before scrolling.
            left = ((idx / 2) * this.makeButtonSize*3 + (this.makeButtonSize/2)+8);

            DevComponents.DotNetBar.ButtonX btn = DrawingUtils.createPanelButton(examdata.Theme.PanelDefaultBackColor);
            // AutoScrollPosition is negative when the panel is scrolled, so adding it places new
            // controls correctly within the scrolled content.
            btn.Location = new Point(left + 8 + scrollPnl.AutoScrollPosition.X, top + 3 + scrollPnl.AutoScrollPosition.Y);

            btn.Size = new Size(this.makeButtonSize, this.makeButtonSize);
            btn.Tag = idx;

            ContextMenuStrip cm = new ContextMenuStrip();
            ToolStripMenuItem cm_rem = new ToolStripMenuItem();

            cm.Items.AddRange(new ToolStripItem[] { cm_rem});
            cm.Size = new System.Drawing.Size(153, 48);
            
            cm_rem.Size = new System.Drawing.Size(152, 22);
            cm_rem.Text = ClientShell.getLanguagePhrase("Remove");
            // The menu item carries the button, so removeImage can reach both the image and,
            // through the button's Tag, the item index.
            cm_rem.Tag = btn;
            cm_rem.Click += new EventHandler(removeImage);

            btn.ContextMenuStrip = cm;

            // The image is loaded off the UI thread; the image id, button and store travel in the
            // state array.
            ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { item.ImageID, btn, _answer.massStore });

            btn.Click += new EventHandler(btnImage_Click);

            TextBox txt = new TextBox();
            txt.Location = new Point(btn.Right + 3, btn.Top);
            txt.Size = new Size(100, this.makeButtonSize);
            txt.Text = item.Text;
            txt.Tag = idx;
            txt.TextChanged += new EventHandler(txt_TextChanged);

            DevComponents.DotNetBar.ButtonX rem = new DevComponents.DotNetBar.ButtonX();
            rem.ColorTable = DevComponents.DotNetBar.eButtonColor.OrangeWithBackground;
            rem.Location = new Point(txt.Right + 3, btn.Top);
            rem.Size = new Size(32, this.makeButtonSize);
            rem.Image = global::ClientExam.Properties.Resources.DeleteImage;
            rem.Tag = idx;
            rem.Click += new EventHandler(btnRemove_Click);
            // The order of this array matters: btnAdd_Click focuses element 1, the caption box.
            return new Control[3] { btn, txt, rem };
        }

        private void removeImage(object sender, EventArgs e)
        {
            ToolStripMenuItem cm = sender as ToolStripMenuItem;

            if (cm != null)
            {
                ButtonX btn = cm.Tag as ButtonX;
                // Only buttons tagged with an int index are handled.
                if (btn != null && btn.Tag is int)
                {
                    int idx = (int)btn.Tag;

                    if (idx >= 0)
                    {
                        Item item = _answer.getAnswer(idx);
                        // Nothing is saved or redrawn when the item has no image.
                        if (item.ImageID != uint.MaxValue)
                        {
                            item.ImageID = uint.MaxValue;

                            ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { item.ImageID, btn, _answer.massStore });

                            RecalcSaveAndReDrawAnswer();
                        }
                    }
                }
            }
        }



        private void txt_TextChanged(object sender, EventArgs e)
        {
            TextBox txt = sender as TextBox;
            if (txt != null)
            {
                // The Tag holds the item index set in AddButton. Every keystroke writes the text
                // back and saves.
                int idx = (int)txt.Tag;
                _answer.getAnswer(idx).Text = txt.Text;

                saveAndReDisplayAnswer();
            }
        }

        private void btnRemove_Click(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            if (btn != null)
            {
                int idx = (int)btn.Tag;

                // Removing an item shifts the later items down one index, so the Tags on the
                // existing controls no longer match. InitControls is called after saving.
                _answer.removeAnswer(idx);

                RecalcSaveAndReDrawAnswer();
                InitControls();
            }
        }

        private void btnImage_Click(object sender, EventArgs e)
        {
            DevComponents.DotNetBar.ButtonX btn = sender as DevComponents.DotNetBar.ButtonX;
            if (btn != null && btn.Tag is int)
            {
                int idx = (int)btn.Tag;

                // The dialog offers only images. Only on OK is the item's ImageID replaced and the
                // button image reloaded.
                EditAttachSelectDialog selFile = new EditAttachSelectDialog(this, _answer.massStore, examdata.client.examProperties.AttachmentType.IMAGE);
                IntPtr p = selFile.Handle;
                if (selFile.ShowDialog(this) == DialogResult.OK)
                {
                    _answer.getAnswer(idx).ImageID = selFile.FileID;

                    ThreadPool.QueueUserWorkItem(DrawingUtils.SetPanelImageThreaded, new object[] { _answer.getAnswer(idx).ImageID, btn, _answer.massStore });

                    RecalcSaveAndReDrawAnswer();
                }
            }
        }
        #endregion
    }
}
