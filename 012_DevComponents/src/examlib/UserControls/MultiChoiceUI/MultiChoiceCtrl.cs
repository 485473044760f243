/*
 * Shows a multiple-choice answer as a column of image-backed check boxes and records the
 * candidate's picks in a MultiChoice answer, limited by its MaxToSelect. DisplayControl rebuilds
 * every box from the answer items and tags each box with its item index, which both the check
 * handler and the editing code use to address the answer. EditMultiChoice reuses that layout for
 * authoring. It turns off the candidate handler and, depending on the view chosen through
 * ViewOnly, either toggles correct answers on click or reorders items when one box is dragged onto
 * another. Each authoring change is saved through the answer's updateMeInStore.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Security.Permissions;

using examdata;
using ClientExam;
using ClientExam.QuestionWizard;
using examdata.client.examProperties;
using examlib.Usercontrols;
using examdata.client.examProperties.answers;
using ClientExam.Properties;
using ClientExam.QuestionWizard.ChoiceEditPanels;

namespace examlib.UserControls.MultiChoiceUI
{
    public partial class MultiChoiceCtrl : CustomUserControl
    {
        /// <summary>
        /// Set only in setQuestionToDisplay, together with _question.
        /// </summary>
        protected MultiChoice _answer;
        private Image _checkImage;
        private Image _unCheckImage;
        private int checkCount = 0;
        /// <summary>
        /// The boxes currently shown, in display order; after DisplayControl a box's position in
        /// this list equals its Tag.
        /// </summary>
        protected List<CheckBox> displayedChkBox = new List<CheckBox>();

        public MultiChoiceCtrl()
        {
            InitializeComponent();
        }

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Click an item to select it as your answer");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        private Image CheckedImage
        {
            get
            {
                // Created once from the resource icon and reused for every checked box.
                if (_checkImage == null)
                    _checkImage = Resources.CheckMark.ToBitmap();
                return _checkImage;
            }
        }

        private Image UnCheckedImage
        {
            get
            {
                if (_unCheckImage == null)
                {
                    // An empty transparent 32x32 bitmap, so an unchecked box still has an image
                    // but nothing is visible.
                    _unCheckImage = new Bitmap(32, 32);
                    using (Graphics g = Graphics.FromImage(_unCheckImage))
                    {
                        g.Clear(Color.Transparent);
                    }
                }

                return _unCheckImage;
            }
        }



        // setting what to display
        protected override void setQuestionToDisplay(Question value)
        {
            // Questions with any other answer type are ignored, and the previous question stays
            // displayed.
            if (value.answerDetail is MultiChoice)
            {
                _question = value;
                _answer = (MultiChoice)_question.answerDetail;

                UpdateLayout();
                Display();
            }
        }

        public override void calcMinSize()
        {
            if (_question == null)
            {
                return;
            }
            //at least big enough to display the background best
            AnswerDetail ad = _question.answerDetail;
            Size newMinSize = new Size();
            newMinSize = new Size(0,0);
            // An ID of UInt32.MaxValue is treated as no background image, and the size stays at
            // zero by zero.
            if (ad.getBackgroundImageID() != UInt32.MaxValue)
            {
                newMinSize = ad.getBackgroundImage().Size;
            }

            //and use the height of the buttons if we'd go past the bottom of the background image
            int bestHeight = (StaticValues.ChoiceButSize.Height + 8) * _answer.AnswerCount + 8;
            // Each button takes its height plus an 8-pixel gap, plus an 8-pixel top margin: three
            // answers with a 40-pixel button height need 3*48+8 = 152.
            if(bestHeight > newMinSize.Height)
            {
                newMinSize.Height = bestHeight;
            }

            //then with the width of buttons if we'd be too short to display the widest button
            int bestWidth = StaticValues.ChoiceButSize.Width + 16;
            // Adding 16 leaves 8 pixels on each side of a button.
            if(bestWidth > newMinSize.Width)
            {
                newMinSize.Width = bestWidth;
            }

            // Stored on the answer detail; DisplayControl later applies it as MinimumSize.
            ad.MinSize = newMinSize;
        }

        protected override void UpdateLayoutControl()
        {
            Question _ = QuestionToDisplay;
        }

        protected override void DisplayControl()
        {
            // clears the controls that each question thinks it owns
            this.Controls.Clear();
            // Old boxes are disposed before the list is emptied, since Controls.Clear only
            // detaches them.
            foreach (CheckBox b in displayedChkBox)
                b.Dispose();
            displayedChkBox.Clear();

            this.BackColor = _answer.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            // Boxes stack down one column from (8,8), each placed 8 pixels below the one before
            // it.
            int displayX = 8;
            int displayY = 8;

            for (int j = 0; j < _answer.AnswerCount; j++)
            {
                examdata.client.examProperties.answers.Item ap = _answer.getAnswer(j);
                CheckBox but = createCheckBox();

                if (!string.IsNullOrEmpty(ap.Text))
                    but.Text = ap.Text;

                but.Location = new Point(displayX, displayY);
                but.Size = StaticValues.ChoiceButSize;
                // The Tag holds the item index, which the check handlers use to address the
                // answer.
                but.Tag = j;

                // The item image is loaded on a pool thread, so building the boxes does not wait
                // for images.
                ThreadPool.QueueUserWorkItem(
                                DrawingUtils.SetDisplayImageThreaded,
                                new object[] { ap.ImageID, but, ap.MassStore }
                                );
                                
                // The saved state is applied before CheckedChanged is hooked, so restoring it does
                // not run canCheckBox.
                if (_answer.UserAnswersContains(j))
                {
                    but.Checked = true;
                }
                else
                {
                    but.Checked = false;
                }
                but.CheckedChanged += Checkbox_CheckStateChanged;
                setCheckBoxImage(but);
                displayedChkBox.Add(but);

                Controls.Add(but);

                displayY += but.Size.Height + 8;
            }

            // set the minimum size once for resizing calculations on the fly
            this.MinimumSize = _answer.MinSize;

            // set the size once
            if (displayedChkBox.Count > 0)
            {
                CheckBox lastbut = displayedChkBox[displayedChkBox.Count-1];
                // Sized to the bottom-right corner of the last box; the MinimumSize set above
                // still applies if it is larger.
                this.Size = new Size(lastbut.Right, lastbut.Bottom);
            }

            OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }

        // handler for checking the box
        protected virtual void Checkbox_CheckStateChanged(object sender, EventArgs e)
        {
            // Once answers are locked a click still flips the box, but nothing is recorded and its
            // image is not updated.
            if (LockedNoMoreAnswers)
                     return;

            CheckBox cb = sender as CheckBox;
            if (sender != null)
            {
                canCheckBox(cb);
                setCheckBoxImage(cb);
            }
        }

        protected void setCheckBoxImage(CheckBox box)
        {
            // Indeterminate leaves the image unchanged.
            switch (box.CheckState)
            {
                case CheckState.Unchecked:
                    box.Image = UnCheckedImage;
                    break;
                case CheckState.Checked:
                    box.Image = CheckedImage;
                    break;
            }
        }

        // handler for checking the box
        protected virtual bool canCheckBox(CheckBox item)
        {
            // Boxes without an int Tag are left alone and report false.
            if (item.Tag is int)
            {
                int index = (int)item.Tag;

                if (item.Checked)
                {
                    // A new check is recorded when MaxToSelect is 0 (no limit) or below the limit;
                    // with MaxToSelect 2 and two already chosen, a third check falls through and
                    // is undone.
                    if (_answer.MaxToSelect == 0 || _answer.UserCount < _answer.MaxToSelect)
                    {
                        _answer.addUserAnswer(index);
                        return true;
                    }
                }
                // Reached on an uncheck or a refused check: the index is dropped and the box
                // forced off, which raises CheckedChanged again, but that second pass finds
                // nothing left to remove.
                if (_answer.UserAnswersContains(index))
                {
                    _answer.removeUserAnswer(index);
                }
                item.Checked = false;
                item.CheckState = CheckState.Unchecked;
            }

            return false;
        }

        //create a check box to show the answers
        private CheckBox createCheckBox()
        {
            CheckBox but = DrawingUtils.createChkButton(Theme.CheckBoxBackColor);
            // With mnemonics off, an ampersand in answer text shows as written and is not read as
            // an access key.
            but.UseMnemonic = false;
            but.Font = this.Font;
            but.ForeColor = this.ForeColor;
            but.Visible = true;
            but.Enabled = true;

            return but;
        }

        protected override void ControlShutDown()
        {
            // Only forgets the boxes; they stay in Controls until the next DisplayControl or until
            // the control is disposed.
            displayedChkBox.Clear();
        }

        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            // Disabling the whole control blocks input to every box during marking.
            Enabled = !lockDisplay;
        }

    }

    public class EditMultiChoice : MultiChoiceCtrl, IEditMode
    {

        /// <summary>
        /// ViewOnly sets at most one of these two flags, and DisplayControl reads them when it
        /// attaches handlers.
        /// </summary>
        private bool reorder = false;
        private bool recordCorrectAnswers = false;
        /// <summary>
        /// The box where the current drag began; null when no drag is in progress.
        /// </summary>
        private CheckBox dragIcon = null;

        public EditMultiChoice() : base()
        {
        }


        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            // Panels are returned in this order: choices, order, correct answers (which must first
            // be given this answer and control through init), then background image.
            EditPanelChoiceCorrect bp = new EditPanelChoiceCorrect();
            bp.init(_answer, this);
            return new SuperEditPanel[] {
                    new EditPanelChoiceChoices(_answer, this),
                    new EditPanelChoiceOrder(_answer, this),
                    bp,
                    new EditPanelGenericBackImg(_answer, this)
                };
        }

        public override void showPanelForBackground()
        {
            // AnswerView.None clears both modes and leaves a plain display.
            ViewOnly(AnswerView.None);
        }


        // display only these features, user wants to edit only
        internal void ViewOnly(AnswerView val)
        {
            reorder = false;
            recordCorrectAnswers = false;

            switch (val)
            {
                case AnswerView.Order:
                    this.reorder = true;
                    break;
                case AnswerView.Correct:
                    this.recordCorrectAnswers = true;
                    break;
            }

            // Redisplay rebuilds the boxes so that their handlers match the new mode.
            Display();
        }

        // handler for checking the box
        protected override void Checkbox_CheckStateChanged(object sender, EventArgs e)
        {
        }

        protected override void DisplayControl()
        {
            // The base rebuilds fresh boxes showing the candidate's answers; the loop below adds
            // the authoring behaviour.
            base.DisplayControl();

            foreach (CheckBox but in displayedChkBox)
            {
                // With AutoCheck off, clicks no longer flip the box, and in correct-answer mode
                // chk_Click sets Checked itself.
                but.AutoCheck = false;

                if (recordCorrectAnswers)
                    but.Click += chk_Click;

                // Correct answers are shown ticked; other boxes keep the state the base set from
                // the user answers.
                if (_answer.isCorrect((int)but.Tag))
                {
                    but.Checked = true;
                    setCheckBoxImage(but);
                }

                if (reorder)
                {
                    but.AllowDrop = true;
                    but.MouseDown += GeneralDoDrag;
                    but.MouseUp += GeneralCancelDrag;
                    but.DragEnter += GeneralDragEnter;
                    but.DragLeave += myBut_DragLeave;
                    but.DragDrop += GeneralDragDrop;
                }
            }

            OnLayoutAnswerControl(new Object(), EventArgs.Empty);
        }

        private void chk_Click(object sender, EventArgs e)
        {
            CheckBox but = sender as CheckBox;
            int n = (int)but.Tag;
            // Toggles the item: a correct one is removed, and otherwise the box is ticked only if
            // addCorrectAnswer reports the item was added.
            if (_answer.CorrectAnswersContains(n))
            {
                _answer.removeCorrectAnswer(n);
                but.Checked = false;
            }
            else if (_answer.addCorrectAnswer(n))
            {
                but.Checked = true;
            }
            setCheckBoxImage(but);
            // Every click is saved, even one that changed nothing.
            _answer.updateMeInStore();
        }

        protected void GeneralDoDrag(Object sender, MouseEventArgs e)
        {
            // MouseDown starts the drag, and the source box is kept here because the data passed
            // to DoDragDrop is only an empty string.
            dragIcon = sender as CheckBox;
            if (dragIcon != null)
            {
                Cursor cur = Cursor;
                this.Cursor = System.Windows.Forms.Cursors.NoMoveVert;
                // DoDragDrop blocks until the drop or cancel, so the cursor is restored only after
                // the drag ends.
                dragIcon.DoDragDrop("", DragDropEffects.Move);
                this.Cursor = cur;
            }
        }

        protected void GeneralCancelDrag(Object sender, MouseEventArgs e)
        {
            // Resets the colour of both the drag source and the box under the mouse, then forgets
            // the source.
            Highlight(dragIcon, false);
            dragIcon = null;
            Highlight(sender, false);
        }

        protected void GeneralDragEnter(Object sender, DragEventArgs e)
        {
            e.Effect = DragDropEffects.Move;
            Highlight(sender, true);
        }

        protected void myBut_DragLeave(Object sender, EventArgs e)
        {
            Highlight(sender, false);
        }

        protected void GeneralDragDrop(Object sender, DragEventArgs e)
        {
            if (sender is CheckBox && dragIcon != null)
            {
                // Tags are item indices: dropping the box tagged 0 onto the one tagged 2 moves
                // item 0 to position 2.
                int toPlace = (int)(sender as CheckBox).Tag;
                int currPlace = (int)dragIcon.Tag;
                moveButton(currPlace, toPlace);
                Highlight(sender, false);
                Highlight(dragIcon, false);
                dragIcon = null;
            }
        }

        private void Highlight(Object sender, bool selected)
        {
            // Any call that is not selecting falls through and restores the theme's normal back
            // colour.
            if (selected)
            {
                CheckBox n = sender as CheckBox;
                if (n != null)
                {
                    n.BackColor = Theme.OrderSelectedColor;
                    return;
                }
            }

            CheckBox bk = sender as CheckBox;
            if (bk != null)
            {
                bk.BackColor = Theme.CheckBoxBackColor;
            }
        }

        private void moveButton(int from, int to)
        {
            // Equal or out-of-range indices leave the order untouched.
            if (from == to)
                return;
            if ((from < 0) || (to < 0) || (from > displayedChkBox.Count - 1) || (to > displayedChkBox.Count - 1))
                return;

            // The item moves by adjacent swaps: moving from 0 to 2 swaps 0 with 1, then 1 with 2,
            // so the item lands at 2 and the items that were at 1 and 2 shift up to 0 and 1.
            if (from < to)
            {
                for (int i = from; i < to; i++)
                {
                    swapButtons(displayedChkBox[i], displayedChkBox[i + 1]);
                    moveButtonIndexes(i, i + 1);
                }
            }
            else
            {
                for (int i = from; i > to; i--)
                {
                    swapButtons(displayedChkBox[i], displayedChkBox[i - 1]);
                    moveButtonIndexes(i, i - 1);
                }
            }

            // DisplayControl then rebuilds every box from the reordered answer, and the new order
            // is saved.
            DisplayControl();
            _answer.updateMeInStore();
        }

        protected virtual void moveButtonIndexes(int i, int j)
        {
            // Swaps the two items in the answer itself, which is what DisplayControl rebuilds
            // from; swapButtons only changes the boxes on screen.
            _answer.swapAnswers(i, j);
        }

        private void swapButtons(CheckBox leftBut, CheckBox rightBut)
        {
            // Image and text are exchanged separately, each branch covering the case where one
            // side is null.
            if (rightBut.BackgroundImage != null)
            {
                if (leftBut.BackgroundImage != null)
                {
                    Image im = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = im;
                }
                else
                {
                    leftBut.BackgroundImage = rightBut.BackgroundImage;
                    rightBut.BackgroundImage = null;
                }
            }
            else
            {
                if (leftBut.BackgroundImage != null)
                {
                    rightBut.BackgroundImage = leftBut.BackgroundImage;
                    leftBut.BackgroundImage = null;
                }
            }

            if (rightBut.Text != null)
            {
                if (leftBut.Text != null)
                {
                    string s = rightBut.Text;
                    rightBut.Text = leftBut.Text;
                    leftBut.Text = s;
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

    }
}
