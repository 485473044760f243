/*
 * Renders a drop-down answer as a row of text labels with a combo box between consecutive strings,
 * and writes the learner's choices back into the DropDown answer. setQuestionToDisplay accepts
 * only questions whose answerDetail is a DropDown, then calls UpdateLayout and Display.
 * DisplayControl rebuilds every child control from _answer, and LayoutBoxes positions them and
 * sizes the control. Selection changes go through dropDownList_SelectedIndexChanged into
 * _answer.setUserAnswer unless answering is locked. lockDisplayforMarking disables the combo boxes
 * and keeps the state for later rebuilds.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using examdata.client.examProperties;
using examlib.Usercontrols;
using DevComponents.DotNetBar;
using DevComponents.DotNetBar.Controls;
using examdata.client.examProperties.answers;
using ClientExam;
namespace examlib.UserControls.DropDownUI
{
    public class DropDownControl : CustomUserControl
    {
        /// <summary>
        /// Answer data shared with the edit subclass; it is set only when a DropDown question is
        /// shown, and the display methods dereference it without a null check.
        /// </summary>
        protected DropDown _answer;
        /// <summary>
        /// Remembered lock state, so combo boxes created by a later DisplayControl are disabled
        /// too.
        /// </summary>
        private bool lockDisplay;
        private IContainer components;
        /// <summary>
        /// Combo boxes keyed by the index of the string they follow; the last string and indices
        /// where isNewLine is true have no entry.
        /// </summary>
        private Dictionary<int, ComboBoxEx> dropDownList = new Dictionary<int, ComboBoxEx>();
        /// <summary>
        /// Labels in the same order as _answer.Strings; LayoutBoxes pairs label i with
        /// dropDownList[i].
        /// </summary>
        private List<LabelX> listText = new List<LabelX>();

        public DropDownControl()
        {
            InitializeComponent();
        }

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("select the correct answer from the drop down's.");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        protected override void setQuestionToDisplay(Question value)
        {
            // Other answer types are ignored, leaving the previously shown question and answer in
            // place.
            if (value.answerDetail is DropDown)
            {
                this._question = value;
                _answer = (DropDown)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }
        protected override void UpdateLayoutControl()
        {
        }

        protected override void DisplayControl()
        {
            // Previous children are disposed and both collections emptied, so a redisplay starts
            // from nothing and no old combo box keeps its handler.
            foreach (LabelX old in listText)
                old.Dispose();
            foreach (ComboBoxEx old in dropDownList.Values)
                old.Dispose();
            Controls.Clear();
            listText.Clear();
            dropDownList.Clear();
            BackColor = _answer.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            Graphics graphics = CreateGraphics();//only to measure string width
            try
            {
                int boxHeight = 25;
                int boxPad = 20;
                foreach (String s in this._answer.Strings)
                {
                    LabelX l = new LabelX();
                    l.BackColor = this._answer.BackColor;
                    // When text and background colours match, the foreground stored on _answer
                    // itself is replaced by its inverse so labels stay readable; the change
                    // persists on the answer.
                    if (_answer.ForeColor == _answer.BackColor)
                    {
                        _answer.ForeColor = DrawingUtils.GetInverseColor(_answer.ForeColor);
                    }
                    l.ForeColor = this._answer.ForeColor;
                    l.Text = s;
                    l.AutoSize = true;
                    Controls.Add(l);
                    l.Show();
                    listText.Add(l);
                }
                // A combo box follows string i unless i is the last string or isNewLine(i) is
                // true; for example, three strings with no new lines give boxes at keys 0 and 1.
                for (int i = 0; i < this._answer.Strings.Length; i++)
                {
                    if (i < (this._answer.Strings.Length - 1) && !this._answer.isNewLine(i))
                    {
                        ComboBoxEx dropdown = createComboBoxEx();
                        dropdown.Name = "list " + i;
                        dropdown.TabIndex = i;
                        dropdown.DropDownStyle = ComboBoxStyle.DropDownList;
                        dropdown.Items.AddRange(_answer.getAnswerList(i).ToArray());
                        // The saved choice is selected before the handler is attached, so
                        // restoring it does not call setUserAnswer.
                        dropdown.SelectedIndex = _answer.getUserAnswerIndex(i);
                        dropdown.SelectedIndexChanged += new EventHandler(dropDownList_SelectedIndexChanged);
                        // Width is the widest item text measured in the control font, at least 10
                        // pixels, plus 20 pixels of padding; an item measuring 73.6 wide gives a
                        // 93 by 25 box.
                        int width = 10;
                        foreach (string t in dropdown.Items)
                        {
                            SizeF size = graphics.MeasureString(t, Font);
                            int length = (int)size.Width;
                            if (length > width)
                            {
                                width = length;
                            }
                        }
                        dropdown.Size = new Size(width + boxPad, boxHeight);
                        if (lockDisplay)
                        {
                            dropdown.Enabled = false;
                        }
                        dropDownList.Add(i, dropdown);
                        Controls.Add(dropdown);
                    }
                }
            }
            finally
            {
                if (graphics != null)
                    graphics.Dispose();
            }

            // Positioning runs only after all labels and combo boxes exist, because LayoutBoxes
            // reads each label's size and looks up the matching combo box.
            LayoutBoxes();
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        /// <summary>
        /// Flows controls left to right from (5,5): label i, then its combo box at the label's
        /// right edge, with the next label 8 pixels after the box. After a new-line index, y drops
        /// 75 pixels and x returns to 5. MaxWidth and MaxHeight grow to the furthest right and
        /// bottom edges, a background image can enlarge them, and the result becomes both minimum
        /// and actual size.
        /// </summary>
        void LayoutBoxes()
        {
            int left = 5;
            int x = left;
            int y = (5);
            int boxHeight = 25;
            for (int i = 0; i < this.listText.Count; i++)
            {
                LabelX l = this.listText[i];
                l.Location = new Point(x, y);
                x = l.Right;
                MaxWidth = MaxWidth < (l.Location.X + l.Size.Width) ? (l.Location.X + l.Size.Width) : MaxWidth;
                MaxHeight = MaxHeight < (l.Location.Y + l.Size.Height) ? (l.Location.Y + l.Size.Height) : MaxHeight;
                if (this._answer.isNewLine(i))
                {
                    y = y + boxHeight * 3;
                    x = left;
                }
                else if (i < (this.listText.Count - 1))
                {
                    ComboBoxEx c = dropDownList[i];
                    c.Location = new Point(x, y);
                    x = c.Right + 8;
                    MaxWidth = MaxWidth < (c.Location.X + c.Size.Width) ? (c.Location.X + c.Size.Width) : MaxWidth;
                    MaxHeight = MaxHeight < (c.Location.Y + c.Size.Height) ? (c.Location.Y + c.Size.Height) : MaxHeight;
                }
            }
            // Any ID other than uint.MaxValue leads to fetching the background image, whose size
            // can only enlarge the bounds.
            if (_answer.getBackgroundImageID() != uint.MaxValue)
            {
                Size imgSize = _answer.getBackgroundImage().Size;
                if (imgSize.Width > MaxWidth) MaxWidth = imgSize.Width;
                if (imgSize.Height > MaxHeight) MaxHeight = imgSize.Height;
            }
            this.MinimumSize = new Size(MaxWidth, MaxHeight);
            this.Size = this.MinimumSize;
        }
        /// <summary>
        /// Shared factory for the combo box look: owner-drawn fixed 14-pixel items, styled by the
        /// DotNetBar style manager and anchored top-left so the absolute positions from layout
        /// hold.
        /// </summary>
        protected static ComboBoxEx createComboBoxEx()
        {
            var sel = new ComboBoxEx();
            sel.Anchor = AnchorStyles.Top | AnchorStyles.Left;
            sel.DisplayMember = "Text";
            sel.DrawMode = DrawMode.OwnerDrawFixed;
            sel.FormattingEnabled = true;
            sel.ItemHeight = 14;
            sel.Style = eDotNetBarStyle.StyleManagerControlled;
            return sel;
        }

        protected override void ControlShutDown()
        {

        }
        /// <summary>
        /// Disables or re-enables the existing combo boxes and stores the flag for boxes built
        /// later.
        /// </summary>
        internal override void lockDisplayforMarking(bool _lockDisplay)
        {
            Console.WriteLine(this.GetHashCode());
            foreach (ComboBoxEx c in this.dropDownList.Values)
            {
                c.Enabled = !_lockDisplay;
            }
            lockDisplay = _lockDisplay;
        }

        /// <summary>
        /// Maps the sender back to its string index by comparing it against each dropDownList
        /// entry, then records the selected index for that key; does nothing while
        /// LockedNoMoreAnswers is true.
        /// </summary>
        protected virtual void dropDownList_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (this.LockedNoMoreAnswers==false && sender is ComboBoxEx)
            {
                ComboBoxEx c = (ComboBoxEx)sender;
                foreach (int key in this.dropDownList.Keys)
                {
                    if (c == this.dropDownList[key])
                    {
                        _answer.setUserAnswer(c.SelectedIndex, key);
                    }
                }
            }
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
            SuspendLayout();
            AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            AutoSize = true;
            Name = "DropDownControl";
            Size = new System.Drawing.Size(398, 118);
            ResumeLayout(false);
        }

       
    }
}
