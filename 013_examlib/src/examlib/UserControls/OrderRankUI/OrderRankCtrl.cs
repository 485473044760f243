/*
 * Shows an order-rank question as a vertical column of check-box buttons, one per position in the
 * user's current order, and lets the user reorder them by drag and drop. DisplayControl rebuilds
 * every button from the answer and tags each with its position. A drag snapshots the user order in
 * CurrUserArray. Entering another button moves the dragged item there by adjacent swaps of both
 * button contents and user answers, and leaving a button restores the snapshot and redraws. A drop
 * keeps the new order unless answers are locked.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using examlib.Usercontrols;
using examdata.client.examProperties.answers;
using examdata.client.examProperties;
using examdata;
using System.Drawing;
using utils;
using System.Drawing.Design;
using examdata.client;
using System.Threading;

namespace examlib.UserControls.OrderRankUI
{
    public class OrderRankCtrl : CustomUserControl
    {
        internal override string HowToStr()
        {
            return ClientExam.ClientShell.getLanguagePhrase("Drag an item to re-order.");
        }
        #region vars to hold question/answer references
        protected examdata.client.examProperties.answers.OrderRank _answer;
        #endregion
        private System.ComponentModel.IContainer components;

        public OrderRankCtrl()
        {
            InitializeComponent();
        }
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
        {
            if (value != null && value.answerDetail is OrderRank)
            {
                _question = value;
                _answer = (OrderRank)_question.answerDetail;
                this.UpdateLayout();
                Display();
            }
        }
        protected override void UpdateLayoutControl()
        {
            Question q = this.QuestionToDisplay;
        }
        /// <summary>
        /// AutoCheck off keeps a click from toggling the button, UseMnemonic off shows an ampersand
        /// in answer text as itself, and AllowDrop lets each button receive the drag events wired
        /// in DisplayControl.
        /// </summary>
        protected CheckBox setupDragButton()
        {
            CheckBox dragButton = DrawingUtils.createChkButton(Theme.OrderDefaultBackColor);
            dragButton.UseMnemonic = false;
            dragButton.AutoCheck = false;
            dragButton.TextAlign = ContentAlignment.MiddleLeft;

            dragButton.AllowDrop = true;
            dragButton.Font = new Font(dragButton.Font, FontStyle.Bold);
            return dragButton;
        }

        protected List<CheckBox> AnswerRenderings = new List<CheckBox>();

        /// <summary>
        /// Buttons are spaced with 8-pixel gaps: width is button width plus 16, and height is
        /// (button height + 8) per answer plus 8, raised to the background image's size. Example:
        /// 200x30 buttons and 4 answers give 216x160.
        /// </summary>
        public override void calcMinSize()
        {
            Size mSize = new Size(0, 0);
            if (_answer.AnswerCount > 0)
            {
                mSize.Width = StaticValues.orderButSize.Width + 8 + 8;
                mSize.Height = (StaticValues.orderButSize.Height + 8) * _answer.AnswerCount + 8;
            }
            if (_answer.getBackgroundImageID() != UInt32.MaxValue)
            {
                Size mPictureSize = _answer.getBackgroundImage().Size;
                if (mPictureSize.Width > mSize.Width)
                {
                    mSize = new Size(mPictureSize.Width, mSize.Height);
                }
                if (mPictureSize.Height > mSize.Height)
                {
                    mSize = new Size(mSize.Width , mPictureSize.Height);
                }
            }
        }
        protected override void DisplayControl()
        {
            this.BackColor = _answer.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            this.SuspendLayout();
            this.Controls.Clear();
            this.AnswerRenderings.Clear();

            // Buttons start at (25,10), and each one sits its own height plus 8 below the previous
            // one.
            int newX = 25;
            int newY = 10;
            int i = 0;
            if (this != null)
            {
                // RandomizeUser shuffles only once (it clears RandomizeAtStart), so the Display
                // that runs again after each drag keeps the user order.
                _answer.RandomizeUser();
            }
            for (i = 0; i < this._answer.UserCount; i++)
            {
                CheckBox newCheckbox = setupDragButton();
                newCheckbox.ForeColor = _answer.ForeColor;
                newCheckbox.BackColor = _answer.BackColor;

                // Position i shows the item whose index getUserAns(i) returns, while the Tag keeps
                // position i for the drag handlers.
                Item ans = _answer.getAnswer(_answer.getUserAns(i));
                String txt = ans.Text;
                if (!String.IsNullOrEmpty(txt))
                {
                    newCheckbox.Text = txt;
                }
                newCheckbox.Location = new Point(newX, newY);
                newCheckbox.Size = StaticValues.orderButSize;
                newCheckbox.Visible = true;
                newCheckbox.Tag = i;
                // The image is loaded on a thread-pool thread through SetDisplayImageThreaded,
                // which receives the image ID, the button and the item's MassStore.
                System.Threading.ThreadPool.QueueUserWorkItem(DrawingUtils.SetDisplayImageThreaded, new object[] { ans.ImageID, newCheckbox, ans.MassStore});


                this.Controls.Add(newCheckbox);
                this.AnswerRenderings.Add(newCheckbox);

                // Handlers go on each newly built button; Controls.Clear above has already taken
                // the previous buttons off the control.
                newCheckbox.MouseDown += new MouseEventHandler(GeneralDoDrag);
                newCheckbox.DragEnter += new DragEventHandler(GeneralDragEnter);
                newCheckbox.DragLeave += new EventHandler(myBut_DragLeave);
                newCheckbox.DragDrop += new DragEventHandler(GeneralDragDrop);
                newY += newCheckbox.Height + 8;
            }
            if (AnswerRenderings.Count > 0)
            {
                CheckBox newCheckbox = AnswerRenderings[AnswerRenderings.Count - 1];
                // The control is sized to the last, lowest button plus a 2-pixel margin, then
                // enlarged to fit the background image.
                this.Size = new Size(newCheckbox.Right + 2, newCheckbox.Bottom + 2);
                if (_answer.getBackgroundImage() != null)
                {
                    Size questionSize = _answer.getBackgroundImage().Size;
                    if (this.Size.Width < questionSize.Width)
                    {
                        this.Width = questionSize.Width;
                    }
                    if (this.Size.Height < questionSize.Height)
                    {
                        this.Height = questionSize.Height;
                    }
                }
            }
            this.ResumeLayout();
            this.OnLayoutAnswerControl(new object(), new EventArgs());
        }
        private CheckBox dragIcon;
        protected int[] CurrUserArray;
        #region - drag and drop
        /// <summary>
        /// DoDragDrop blocks until the drag ends, so the cursor is restored only afterwards. The
        /// handlers find the dragged button through dragIcon, not through the drag data.
        /// </summary>
        protected virtual void GeneralDoDrag(object sender, MouseEventArgs e)
        {
            this.dragIcon = sender as CheckBox;
            if (this.dragIcon != null)
            {
                Cursor prev = this.Cursor;
                this.Cursor = Cursors.NoMoveVert;
                this.CurrUserArray = _answer.getUserFullArray();
                this.dragIcon.DoDragDrop("", DragDropEffects.Move);
                this.Cursor = prev;
            }
        }
        protected void GeneralDragEnter(object sender, DragEventArgs e)
        {
            e.Effect = DragDropEffects.Move;
            this.Highlight(sender, true);
            CheckBox c = sender as CheckBox;
            if (c != null && this.dragIcon != null && this.dragIcon != c)
            {
                // Tags are positions, so this moves the dragged item to the hovered position. Each
                // DragLeave restores the order, and the dragged button keeps its original Tag, so
                // each preview is the drag-start order with one move applied.
                this.moveButton((int)(this.dragIcon.Tag), (int)(c.Tag));
            }
        }
        protected virtual void myBut_DragLeave(object sender, EventArgs e)
        {
            this.Highlight(dragIcon, false);
            this.Highlight(sender, false);
            // Restoring the snapshot undoes the preview, so a drag that ends off the buttons
            // leaves the drag-start order.
            if (this.CurrUserArray != null)
            {
                this._answer.setUserArray(this.CurrUserArray);
                this.Display();
            }
        }
        protected virtual void GeneralDragDrop(object sender, DragEventArgs e)
        {
            // When answers are locked, the previewed move is discarded; otherwise the order set by
            // the last DragEnter stays.
            if (LockedNoMoreAnswers && this.CurrUserArray != null)
            {
                this._answer.setUserArray(this.CurrUserArray);
            }
            CheckBox temp = sender as CheckBox;
            if (temp != null)
            {
                this.Highlight(temp, false);
                this.Highlight(this.dragIcon, false);
                this.dragIcon = null;
                Display();
            }
        }

        private void Highlight(object sender, bool selected)
        {
            if (selected)
            {
                CheckBox temp = sender as CheckBox;
                if (temp != null)
                {
                    temp.BackColor = Theme.OrderSelectedColor;
                }
            }
            else
            {
                CheckBox temp2 = sender as CheckBox;
                if (temp2 != null)
                {
                    temp2.BackColor = Theme.OrderDefaultBackColor;
                }
            }
        }

#endregion

        /// <summary>
        /// Moves the item at from to position to by adjacent swaps, so the items in between shift
        /// one place. Example: from 1 to 3 turns A B C D into A C B D and then A C D B. Equal or
        /// out-of-range positions do nothing.
        /// </summary>
        private void moveButton(int from, int to)
        {
            if (from == to)
                return;
            if (from < 0 || to < 0 || from > this.AnswerRenderings.Count - 1 || to > this.AnswerRenderings.Count - 1)
                return;

            if (from < to)
            {

                for (int i = from; i < to; i++)
                {
                    this.swapButtons(this.AnswerRenderings[i], this.AnswerRenderings[i + 1]);
                    this.moveButtonIndexes(i, i+1);
                }
            }
            else
            {
                for (int i = from; i > to; i--)
                {
                    this.swapButtons(this.AnswerRenderings[i], this.AnswerRenderings[i - 1]);
                    this.moveButtonIndexes(i, i - 1);
                }
            }
        }
        /// <summary>
        /// Virtual so a subclass can change how a swap is recorded; here the two user-answer
        /// positions are swapped.
        /// </summary>
        protected virtual void moveButtonIndexes(int i, int j)
        {
            _answer.swapUserAnswers(i, j);
        }

        /// <summary>
        /// Only the image and text are exchanged; the Tags stay, so each button keeps its position.
        /// A null on one side takes the other's value and leaves null behind.
        /// </summary>
        private void swapButtons(CheckBox leftBut, CheckBox rightBut)
        {
            if (rightBut.BackgroundImage != null)
            {
                if (leftBut.BackgroundImage != null)
                {
                    Image temp = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = temp;
                }
                else
                {
                    leftBut.BackgroundImage = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = null;
                }
            }
            else if (leftBut.BackgroundImage != null)
            {
                rightBut.BackgroundImage = leftBut.BackgroundImage;
                leftBut.BackgroundImage = null;
            }

            //--
            if (rightBut.Text != null)
            {
                if (leftBut.Text != null)
                {
                    String Temp = rightBut.Text;
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = Temp;
                }
                else
                {
                    leftBut.Text = rightBut.Text;
                    rightBut.Text = null;
                }
            }
            else
            {
                if (leftBut.Text != null)
                {
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = null;
                }
            }
        }

        /// <summary>
        /// This method will make sure to remove all the remaining controls from this object
        /// </summary>
        protected override void ControlShutDown()
        {
            foreach (CheckBox c in this.AnswerRenderings)
            {
                this.Controls.Remove(c);
                c.Dispose();
            }
            this.AnswerRenderings.Clear();
        }
        #region handle display for marking
        internal override void lockDisplayforMarking(Boolean lockDisplay)
        {
            // Disables the whole control, so no drag can start while it is locked for marking.
            this.Enabled = !lockDisplay;
        }
        #endregion

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // OrderRankCtrl
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "OrderRankCtrl";
            this.Size = new System.Drawing.Size(327, 257);
            this.ResumeLayout(false);
        }
    }
}
