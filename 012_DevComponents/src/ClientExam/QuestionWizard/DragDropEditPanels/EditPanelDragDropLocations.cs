/*
 * Provides the step of the drag-and-drop question wizard where result locations are added and
 * removed. The Add button appends a new user-answer location at the origin and resizes items to
 * the answer's font. It then passes the new item to a placement routine bounded by the larger of
 * the answer's minimum size and the parent's client area, and saves and redraws. Removing a
 * location drops the first user answer at the same point and every correct answer at that point,
 * then saves, redraws and rebuilds the inherited controls. Showing the panel displays instructions
 * and switches the editor to its locations view.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

using examdata;
using examdata.client.examProperties.answers;
using ClientExam.QuestionWizard;
using examlib.UserControls;
using examlib.Usercontrols;
using examlib.UserControls.DragDropUI;
using ClientExam.QuestionEditors.DragDropUI;
using examdata.client.examProperties;
using DevComponents.DotNetBar.Controls;
using DevComponents.DotNetBar;
using System.ComponentModel;
using examlib.UserControls.Draggable;

namespace ClientExam.QuestionWizard.DragDropEditPanels
{
    public class EditPanelDragDropLocations : EditPanelGenericAddAndScroll
    {

        private EditDragDropCtrl    _ctrl       = null;
        private examdata.client.examProperties.answers.DragDrop _answer     = null;
        private IContainer components;

        public EditPanelDragDropLocations(examdata.client.examProperties.answers.DragDrop answer, EditDragDropCtrl ctrl) : base(answer, ctrl)
        {
            _answer = answer;
            _ctrl = ctrl;
            InitializeComponent();
            IntPtr dragger = this.Handle; // ensure the controls drag proxy is created on this thread NOT the drag thread!!!!!!
            this.DoubleBuffered = true;
            btnAdd.Text = ClientShell.getLanguagePhrase("Add Answer Location");
            InitControls();
        }
        public override string blurb()
        {
            return ClientShell.getLanguagePhrase("Locations");
        }
        public override string ToolTipBlurb()
        {
            return ClientShell.getLanguagePhrase("Result Locations");
        }
        /// <summary>
        /// Shows the instructions and the locations view when the panel becomes visible; becoming
        /// hidden changes nothing.
        /// </summary>
        public override void controlVisibleChanged()
        {
            if (this.Visible)
            {
                InfoLabelText(
                    ClientShell.getLanguagePhrase("Add Result Locations,")
                    + "\r\n"
                    + ClientShell.getLanguagePhrase("Drag the Answer Locations (Coloured Outlines) to the desired location.")
                    + Environment.NewLine
                    + ClientShell.getLanguagePhrase("(Hold 'Alt' key to Disable 'Snap To Grid')")
                    );
                _ctrl.ViewOnly(AnswerView.Locations);
            }
        }

        /// <summary>
        /// Adds one location if the item count allows it, otherwise shows a message and leaves the
        /// answer unchanged.
        /// </summary>
        protected override void btnAdd_Click(object sender, EventArgs e)
        {
            // The count is taken before the new item exists and leaves out CorrectAnswers; for
            // example 3 user answers, 4 answers and 2 storyboard items give 9, and the add goes
            // ahead while 9 is at most StaticValues.MaxItems.
            int unique_count = _answer.UserAnswers.Count;
            if ((unique_count + _answer.Answers.Count + _answer.Storyboard.Count) <= StaticValues.MaxItems)
            {
                // The new location starts at (0, 0) with the minimum item size; its final position
                // comes from CorrectItemLocations below.
                ItemLocation newAnswer = new ItemLocation(_answer.massStore, new Point(0, 0), StaticValues.ItemMinSize, String.Empty, uint.MaxValue);
                _answer.addUserAnswer(newAnswer);

                // Called directly on this thread with an argument that is not read; it resizes
                // items and also saves and redraws, so each add saves and redraws twice.
                ThreadCorrectSizesRecalcSaveRedraw(null);

                // auto format so the issue is not shown!
                List<ItemLocation> allLocations = new List<ItemLocation>(_answer.Answers);
                // Unlike the resize step, the placement step also sees the storyboard items, so
                // the new item is placed against every item of the answer.
                allLocations.AddRange(_answer.UserAnswers);
                allLocations.AddRange(_answer.CorrectAnswers);
                allLocations.AddRange(_answer.Storyboard);
                // Size is a value type, so widening this copy leaves _answer.MinSize untouched;
                // each dimension takes the larger value, e.g. a minimum of 400x300 and a parent
                // client area of 600x250 give 600x300, and without a parent only the minimum is
                // used.
                Size minSize = _answer.MinSize;
                if (_ctrl.Parent != null)
                {
                    if (_ctrl.Parent.ClientRectangle.Width > minSize.Width)
                        minSize.Width = _ctrl.Parent.ClientRectangle.Width;
                    if (_ctrl.Parent.ClientRectangle.Height > minSize.Height)
                        minSize.Height = _ctrl.Parent.ClientRectangle.Height;
                }

                examlib.Usercontrols.DrawingUtils.CorrectItemLocations(newAnswer, allLocations, minSize);

                this.RecalcSaveAndReDrawAnswer(); 
            }
            else
            {
                MessageBox.Show(this, ClientShell.getLanguagePhrase("You have reached the maximum amount of items allowed."), ClientShell.getLanguagePhrase("Maximum Items Reached"));
            }
        }

        protected override List<Control> generateControls()
        {
            List<Control> cont = new List<Control>();
            return cont;
        }

        private Control[] CreateControls(int iListIndex)
        {
            ItemLocation thisListItem = _answer.UserAnswers[iListIndex];
            int top = 0;
            int left = 0;
            if ((iListIndex % 2) == 1)
                top = 35;
            left = (iListIndex / 2) * 107;
            LabelX lblIndex = new LabelX();
            lblIndex.Location = new Point(left + 8 + scrollPnl.AutoScrollPosition.X, (top + 3) + scrollPnl.AutoScrollPosition.Y);
            lblIndex.Size = new Size(64, 32);
            lblIndex.ForeColor = DrawingUtils.getSelectionColors(iListIndex);
            lblIndex.Text = ClientShell.getLanguagePhrase("Answer");

            ButtonX btnRemove = new ButtonX();

            btnRemove.ColorTable = eButtonColor.OrangeWithBackground;
            btnRemove.Name = "rem" + iListIndex;
            btnRemove.Tag = new object[2] { thisListItem, DraggableType.USER };
            btnRemove.Location = new Point(lblIndex.Right + 3, lblIndex.Top);
            btnRemove.Size = new Size(32, 32);
            btnRemove.Image = ClientExam.Properties.Resources.DeleteImage;
            btnRemove.Click += new EventHandler(btnRemove_Click);
            return new Control[2] { lblIndex, btnRemove };
        }

        void btnRemove_Click(object sender, EventArgs e)
        {
            ButtonX btnSender = sender as ButtonX;
            if (btnSender != null && btnSender.Tag != null)
            {
                object[] os = btnSender.Tag as object[];
                ItemLocation il = os[0] as ItemLocation;
                removeLocationItem(il);
            }
        }

        /// <summary>
        /// Matches by Location value, not by reference, so any item at the same point counts; only
        /// the first matching user answer is removed, but every correct answer at that point goes,
        /// and if no user answer matches the panel still saves and redraws.
        /// </summary>
        internal void removeLocationItem(ItemLocation it)
        {
            int removeIndex = -1;
            for (int i = 0; i < _answer.UserAnswers.Count; i++)
            {
                if (_answer.UserAnswers[i].Location == it.Location)
                {
                    removeIndex = i;
                    break;
                }
            }
            if (removeIndex > -1)
            {
                _answer.UserAnswers.RemoveAt(removeIndex);
            }

            List<int> removeCorrects = new List<int>();
            for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
            {
                if (_answer.CorrectAnswers[i].Location == it.Location)
                    removeCorrects.Add(i);
            }
            if (removeCorrects.Count > 0)
            {
                // Removes from the highest index down so earlier removals do not shift indices
                // still waiting; matches at 1 and 3 remove 3 first, then 1.
                for (int i = removeCorrects.Count - 1; i >= 0; i--)
                    _answer.CorrectAnswers.RemoveAt(removeCorrects[i]);
            }

            RecalcSaveAndReDrawAnswer();

            // Rebuilds the inherited controls after the lists have changed.
            InitControls();
        }

        /// <summary>
        /// Resizes answers, user answers and correct answers, but not storyboard items, with the
        /// font built from the answer's font family and size, then saves and redraws.
        /// </summary>
        private void ThreadCorrectSizesRecalcSaveRedraw(object obj)
        {
            List<ItemLocation> allLocations = new List<ItemLocation>(_answer.Answers);
            allLocations.AddRange(_answer.UserAnswers);
            allLocations.AddRange(_answer.CorrectAnswers);

            examlib.Usercontrols.DrawingUtils.CorrectSizes(allLocations, null, examlib.Usercontrols.DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize));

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
