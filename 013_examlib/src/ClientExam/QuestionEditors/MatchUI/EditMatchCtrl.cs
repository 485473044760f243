/*
 * Edits a match question's item layout and answer key on top of the shared MatchControl display.
 * ViewOnly picks the mode. Item mode lets the author drag item picture boxes with edge snapping
 * and overlap rejection. Correct mode passes mouse events to the base control so links between
 * items can be drawn. None, used for the background, turns both off. Each confirmed change goes
 * into the Match answer (item locations or CorrectAnswers) and is pushed to the store through
 * ItemUpdate, while Arrows holds the drawn lines, which redefineAllLinks rebuilds from
 * CorrectAnswers.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using examdata.client.examProperties.answers;
using examdata.client.examProperties;
using utils;
using examdata;
using examlib.Usercontrols;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.MatchEditPanels;
namespace ClientExam.QuestionEditors.MatchUI
{
    public class EditMatchCtrl : examlib.UserControls.MatchUI.MatchControl
        , examlib.UserControls.IEditMode
    {
        public EditMatchCtrl()
        {
            InitializeComponent();
            // Reading Handle forces the native window handle to be created during construction,
            // before the control is first shown.
            IntPtr handle = this.Handle;
            this.VisibleChanged += new EventHandler(EditMatchCtrl_VisibleChanged);
        }

        void EditMatchCtrl_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible && this.Parent !=null)
            {
                this.Parent.SizeChanged += new EventHandler(Parent_SizeChanged);
            }
        }

        void Parent_SizeChanged(object sender, EventArgs e)
        {
        }
        #region IEditMode Members

        /// <summary>
        /// Returns the wizard panels in this order: item editing, correct-link editing and
        /// background image. Each gets the same Match answer and this control, and the correct-link
        /// panel receives them through an extra init call.
        /// </summary>
        SuperEditPanel[] examlib.UserControls.IEditMode.GetEditPanels()
        {
            EditPanelMatchCorrect ep2 = new ClientExam.QuestionWizard.MatchEditPanels.EditPanelMatchCorrect();
            ep2.init(_answer,this);
            return new SuperEditPanel[] { new EditPanelMatchItems(_answer,this), ep2, new EditPanelGenericBackImg(_answer, this) };
        }
        #endregion
        /// <summary>
        /// Item-drag mode flag; only ViewOnly sets it, and never together with EditCorrect.
        /// </summary>
        private bool EditItems;
        private bool _dragging;
        /// <summary>
        /// Grab point recorded at MouseDown and start position of the dragged box; both stay
        /// (-1,-1) until the first drag, and the start position is restored when a drop overlaps
        /// another box.
        /// </summary>
        private Point _PreviousLocation = new Point(-1, -1);
        private Point _OriginalLocation = new Point(-1, -1);
        private PictureBox _picDragging = null;
        private List<PictureBox> listPicBoxes = new List<PictureBox>();
        private bool EditCorrect;
        private System.ComponentModel.IContainer components;

        public override void showPanelForBackground()
        {
            this.ViewOnly(AnswerView.None);
        }
        /// <summary>
        /// Both flags are reset first, so at most one mode is active. Items enables dragging,
        /// Correct enables the base linking behaviour, and any other value, such as None for the
        /// background panel, disables both before Display redraws.
        /// </summary>
        internal void ViewOnly(AnswerView val)
        {
            this.EditCorrect = false;
            this.EditItems = false;
            switch (val)
            {
                case AnswerView.Items:
                    this.EditItems = true;
                    break;
                case AnswerView.Correct:
                    this.EditCorrect = true;
                    break;
            }
            this.Display();
        }

        protected override void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            if (this.EditCorrect)
            {
                base.backgroundPanel_Paint(sender, e);
            }
        }
        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
        {
            // A question whose answer is not a Match is ignored, and the previous question and
            // answer stay in place.
            if (value != null && value.answerDetail is Match)
            {
                _question = value;
                _answer = (Match)_question.answerDetail;
            }
        }
        protected override void DisplayControl()
        {
            base.DisplayControl();
            this.btnClear.Enabled = this.EditCorrect;
        }
        /// <summary>
        /// Grows StaticValues.MatchMinSize to fit the background image (when its ID is not
        /// uint.MaxValue) and the bottom-right corner of every item, then adds 40 to the height.
        /// Example: a 300x200 minimum with one item at (250,180) sized 100x40 becomes 350x220, then
        /// 350x260.
        /// </summary>
        public override void calcMinSize()
        {
            if (_question != null)
            {
                Size mSize = StaticValues.MatchMinSize;
                if (_answer.getBackgroundImageID() != uint.MaxValue)
                {
                    Size mPictureSize = _answer.getBackgroundImage().Size;
                    if (mPictureSize.Width > mSize.Width)
                    {
                        mSize.Width = _answer.getBackgroundImage().Size.Width;
                    }
                    if (_answer.getBackgroundImage().Size.Height > mSize.Height)
                    {
                        mSize.Height = _answer.getBackgroundImage().Size.Height;
                    }
                }
                foreach (examdata.client.examProperties.answers.ItemLocation what in  _answer.Answers)
                {
                    if (what.Location.X + what.Width > mSize.Width)
                    {
                        mSize.Width = what.Location.X + what.Width;
                    }
                    if (what.Location.Y + what.Height > mSize.Height)
                    {
                        mSize.Height = what.Location.Y + what.Height;
                    }
                }
                mSize.Height += 40;
                _answer.MinSize = mSize;
            }
        }
        protected override void backgroundPanel_MouseUp(object sender, MouseEventArgs e)
        {
            if (this.EditCorrect)
            {
                base.backgroundPanel_MouseUp(sender, e);
            }
        }
        /// <summary>
        /// Base handling runs only in correct mode; the rest finishes an item drag and runs only in
        /// item mode.
        /// </summary>
        protected override void GeneralMouseUp(object sender, MouseEventArgs e)
        {
            if (this.EditCorrect)
            {
                base.GeneralMouseUp(sender, e);
            }
            if (!EditItems)
                return;
            if (_dragging && _picDragging != null)
            {
                // The Tag is the item's index into _answer.Answers, so only tagged picture boxes
                // are moved.
                if (_picDragging.Tag is int)
                {
                    this.AutoSize = false;
                    bool foundIntersect = false;
                    //check for the alt key being pressed. This will allow
                    //a drag without checking to see if another control was 
                    //hit.
                    if ((ModifierKeys & Keys.Alt) == 0)
                    {
                        // Holding Alt skips this overlap test, so any drop position is accepted.
                        foreach (PictureBox p in listPicBoxes)
                        {
                            if (_picDragging.Bounds.IntersectsWith(p.Bounds) && p != _picDragging)
                            {
                                foundIntersect = true;
                                break;
                            }
                        }
                    }
                    // An overlapping drop puts the box back where the drag began and leaves the
                    // answer unchanged. Otherwise the location is written to the answer, the
                    // minimum size and display are recomputed, and the answer is stored.
                    if (foundIntersect)
                    {
                        this._picDragging.Location = this._OriginalLocation;
                    }
                    else
                    {
                        this._answer.Answers[(int)(_picDragging.Tag)].Location = this._picDragging.Location;
                        this.calcMinSize();
                        this.Display();
                        this.ItemUpdate();
                    }
                    this._dragging = false;
                    this._picDragging = null;
                }
            }
        }
        /// <summary>
        /// _PreviousLocation is not updated during the move, so each event offsets the box by the
        /// cursor's distance from the grab point recorded at MouseDown.
        /// </summary>
        protected override void GeneralMouseMove(object sender, MouseEventArgs e)
        {
            if (this.EditCorrect)
            {
                base.GeneralMouseMove(sender, e);
            }
            if (!EditItems)
                return;
            if (this._dragging && this._picDragging != null)
            {
                Point p = this._picDragging.Location;
                p.Offset(e.Location.X - _PreviousLocation.X, e.Location.Y - _PreviousLocation.Y);

                //make sure the alt key is not being pressed by the user.
                if((ModifierKeys & Keys.Alt) == 0)
                {
                    // An edge snaps to a nearby edge of any other box when it lies strictly within
                    // snapToGridAllowance of it. The pairs are left to left, top to top, left to
                    // right, top to bottom, right to left, bottom to top, right to right and
                    // bottom to bottom, and later rules and later boxes override earlier snaps.
                    foreach (PictureBox pic in listPicBoxes)
                    {
                        if (_picDragging != pic)
                        {
                            int rightedgeOther = pic.Location.X + pic.Size.Width;
                            int bottomedgeOther = pic.Location.Y + pic.Size.Height;
                            int MaxDistanceCanMoveY = StaticValues.snapToGridAllowance;
                            int MaxDistanceCanMoveX = StaticValues.snapToGridAllowance;

                            // Example with an allowance of 5: another box at X=100 and a candidate
                            // X of 97 gives 95 < 97 < 105, so X becomes 100; a candidate of 95 is
                            // outside the open range and stays.
                            if (p.X > pic.Location.X - MaxDistanceCanMoveX && p.X < pic.Location.X + MaxDistanceCanMoveX)
                            {
                                p.X = pic.Location.X;
                            }
                            if (p.Y > pic.Location.Y - MaxDistanceCanMoveY && p.Y < pic.Location.Y + MaxDistanceCanMoveY)
                            {
                                p.Y = pic.Location.Y;
                            }
                            if (p.X > pic.Location.X + pic.Size.Width - MaxDistanceCanMoveX && p.X < pic.Location.X + pic.Size.Width + MaxDistanceCanMoveX)
                            {
                                p.X = pic.Location.X + pic.Size.Width;
                            }
                            if (p.Y > pic.Location.Y + pic.Size.Height - MaxDistanceCanMoveY && p.Y < pic.Location.Y + pic.Size.Height + MaxDistanceCanMoveY)
                            {
                                p.Y = pic.Location.Y + pic.Size.Height;
                            }
                            // Right-edge rules subtract the dragged width; e.g. width 80 against
                            // another left edge of 300 gives p.X = 220.
                            if (p.X + _picDragging.Size.Width > pic.Location.X - MaxDistanceCanMoveX && p.X + _picDragging.Size.Width < pic.Location.X + MaxDistanceCanMoveX)
                            {
                                p.X = pic.Location.X - _picDragging.Size.Width;
                            }
                            if (p.Y + _picDragging.Size.Height > pic.Location.Y - MaxDistanceCanMoveY && p.Y + _picDragging.Size.Height < pic.Location.Y + MaxDistanceCanMoveY)
                            {
                                p.Y = pic.Location.Y - _picDragging.Size.Height;
                            }
                            if (p.X + _picDragging.Size.Width > rightedgeOther - MaxDistanceCanMoveX && p.X + _picDragging.Size.Width < rightedgeOther + MaxDistanceCanMoveX)
                            {
                                p.X = pic.Location.X + pic.Size.Width - _picDragging.Size.Width;
                            }
                            if (p.Y + _picDragging.Size.Height > bottomedgeOther - MaxDistanceCanMoveY && p.Y + _picDragging.Size.Height < bottomedgeOther + MaxDistanceCanMoveY)
                            {
                                p.Y = pic.Location.Y + pic.Size.Height - _picDragging.Size.Height;
                            }
                        }
                    }
                }
                // The snapped position passes through DrawingUtils.ValidateLocation before it is
                // applied, and the box is raised above the others.
                p = DrawingUtils.ValidateLocation(p, _picDragging);
                this._picDragging.Location = p;
                _picDragging.BringToFront();
            }
        }
        protected override void GeneralMouseDown(object sender, MouseEventArgs e)
        {
            if (EditCorrect)
            {
                base.GeneralMouseDown(sender, e);
            }
            if (!EditItems)
                return;
            // The flag is set even for a non-PictureBox sender; _picDragging is then null, so the
            // move and up handlers ignore the drag.
            this._dragging = true;
            PictureBox p = sender as PictureBox;
            this._picDragging = p;
            if (p != null)
            {
                this._PreviousLocation = e.Location;
                this._OriginalLocation = p.Location;
                this.AutoSize = true;
            }
        }
        /// <summary>
        /// Boxes clear of each other horizontally or vertically are joined between the midpoints of
        /// their facing edges. For overlapping boxes, the left edges and then the top edges decide
        /// the sides. The start point is always on the left or upper box, whatever the link
        /// direction.
        /// </summary>
        protected override  void addLink(PictureBox from, PictureBox to, bool redefine)
        {
            int x1 = 0;
            int y1 = 0;
            int x2 = 0;
            int y2 = 0;

            //we need to figure out which sides of the pictureboxes are closest to
            //each other.  From there, we will start drawing from those sides.

#region draw user ans from control

            if (from.Location.X + from.Width < to.Location.X)
            {
                //The left edge is less than than the right edge, so we should draw from/to there
                x1 = from.Location.X + from.Width;
                // Example: from at (10,10) sized 50x20 and to at (100,50) sized 50x20 give 60 <
                // 100, so the line runs from (60,20) to (100,60).
                y1 = from.Location.Y + from.Height / 2;
                x2 = to.Location.X;
                y2 = to.Location.Y + to.Height / 2;
            }
            else if (from.Location.X > to.Location.X + to.Width)
            {
                //The from control is to the right of the To control
                x1 = to.Location.X + to.Width;
                y1 = to.Location.Y + to.Height / 2;
                x2 = from.Location.X ;
                y2 = from.Location.Y + from.Height / 2;
            }
            else if (from.Location.Y + from.Height < to.Location.Y)
            {
                //The from control is above the To control
                x1 = from.Location.X + from.Width / 2;
                y1 = from.Location.Y + from.Height;
                x2 = to.Location.X + to.Width / 2;
                y2 = to.Location.Y;
            }
            else if (from.Location.Y > to.Location.Y + to.Height)
            {
                //The from control is below the To control
                x1 = to.Location.X + to.Width / 2;
                y1 = to.Location.Y + to.Height;
                x2 = from.Location.X + from.Width / 2;
                y2 = from.Location.Y;
            }
            else if (from.Location.X < to.Location.X)
            {
                //The left edge is less than than the right edge, so we should draw from/to there
                x1 = from.Location.X + from.Width;
                y1 = from.Location.Y + from.Height / 2;
                x2 = to.Location.X;
                y2 = to.Location.Y + to.Height / 2;
            }
            else if (from.Location.X > to.Location.X)
            {
                //The from control is to the right of the To control
                x1 = to.Location.X + to.Width;
                y1 = to.Location.Y + to.Height / 2;
                x2 = from.Location.X;
                y2 = from.Location.Y + from.Height / 2;
            }
            else if (from.Location.Y < to.Location.Y)
            {
                //The from control is above the To control
                x1 = from.Location.X + from.Width / 2;
                y1 = from.Location.Y + from.Height;
                x2 = to.Location.X + to.Width / 2;
                y2 = to.Location.Y;
            }
            else if (from.Location.Y > to.Location.Y)
            {
                //The from control is below the To control
                x1 = to.Location.X + to.Width / 2;
                y1 = to.Location.Y + to.Height;
                x2 = from.Location.X + from.Width / 2;
                y2 = from.Location.Y;
            }
#endregion
            // When redefining, the pair already exists and is only drawn. Otherwise it is drawn
            // only if addCorrectAnswer returns true. Boxes at the same location match no case and
            // leave every coordinate at 0; this is logged as an error and the line is still added.
            if (redefine || this._answer.addCorrectAnswer((int)from.Tag, (int)to.Tag))
            {
                //the last control added
                if(x1==0 || y1== 0 || x2==0 || y2==0)
                {
                    utils.Log.LogMessage("exam.client.editmatchLinks", LogLevel.Error, "error new line was not set correctly", new object[] { });
                }
                Arrows.addLine(new examlib.UserControls.MatchUI.MatchControl.MyLine(x1, y1, x2, y2, (int)from.Tag, (int)to.Tag));
                utils.Log.LogMessage("exam.client.editmatchLinks", LogLevel.Info, "link 1={0},{1} - {2},{3}", new object[] {x1,y1 ,x2 , y2 });
                this.Invalidate();
            }
            if (!redefine)
            {
                // Only new links are stored; rebuilding from existing pairs leaves the store
                // untouched.
                ItemUpdate();
            }
        }
        /// <summary>
        /// Each pair's From and To index answerRenderings, and redefine is passed so the answer key
        /// itself is not changed.
        /// </summary>
        protected override void redefineAllLinks()
        {
            this.Arrows.Clear();
            if (_answer != null && answerRenderings != null && answerRenderings.Count > 0)
            {
                foreach (Match.MatchPair pair in _answer.CorrectAnswers)
                {
                    addLink(this.answerRenderings[pair.From], answerRenderings[pair.To], true);
                }
            }
            this.Invalidate();
        }
        protected override void removeAnswer(examlib.UserControls.MatchUI.MatchControl.MyLine delLine)
        {
            this._answer.removeCorrectAnswer(delLine.leftID, delLine.rightID);
        }
        internal void ClearLinks()
        {
            clearLinks();
        }

        /// <summary>
        /// Empties both the answer key and the drawn lines, stores the answer and repaints.
        /// </summary>
        protected override void clearLinks()
        {
            this._answer.CorrectAnswers.Clear();
            this.Arrows.Clear();
            this.ItemUpdate();                
            this.Invalidate();
        }
        private void ItemUpdate()
        {
            // Called after each moved item, new link or cleared key.
            this._answer.updateMeInStore();
        }
        protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // EditMatchCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "EditMatchCtrl";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
