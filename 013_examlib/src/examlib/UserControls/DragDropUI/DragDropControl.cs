/*
 * Shows a drag-and-drop question whose items the user rearranges by dragging. setQuestionToDisplay
 * stores the question and its DragDrop detail, and DisplayControl then rebuilds every child item
 * from it, scaled down to fit the parent's answer area. A press records where the item and the
 * mouse started, each move shifts the item within this control's bounds, and a release calls
 * swapItemObj on the first other user item the dragged one overlaps, then snaps the dragged item
 * back. The lockDisplay4Mark flag, set by lockDisplayforMarking, keeps items built later from
 * being draggable.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using ClientExam;
using examlib.Usercontrols;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls.Draggable;
using utils;




namespace examlib.UserControls.DragDropUI
{
    public partial class DragDropControl : CustomUserControl
    {

        /// <summary>
        /// Items built from the question's answer list. They get drag handlers but are never
        /// checked as drop targets.
        /// </summary>
        protected List<DraggableItemControl> AnswerDraggableItems = new List<DraggableItemControl>();
        /// <summary>
        /// Items built from the user's answers. On release these are the only drop targets checked,
        /// and when hidden the paint handler outlines them.
        /// </summary>
        protected List<DraggableItemControl> UserLocNonDragItems = new List<DraggableItemControl>();

        /// <summary>
        /// Background items from the storyboard. They get no mouse handlers, so they never move.
        /// </summary>
        protected List<DraggableItemControl> StoryBoardItems = new List<DraggableItemControl>();

        protected DragDrop _answer;

        /// <summary>
        /// Mouse position recorded at press, and (-1,-1) until the first press. It is not updated
        /// during a drag, so each move is measured from the press point.
        /// </summary>
        private Point previousLocation = new Point(-1, -1);
        /// <summary>
        /// Item location at press. The item is put back here on release.
        /// </summary>
        private Point originalLocation = new Point(-1, -1);

        /// <summary>
        /// The unscaled image is kept so that each rescale starts from it, not from an earlier
        /// scaled copy. scaledBackground is the current resized copy, and it is disposed once a
        /// newer copy replaces it.
        /// </summary>
        private Image originalBackground;
        private Image scaledBackground;
        
        public DragDropControl()
            : base()
        {

            InitializeComponent();
            this.Name = "DragDropStoryboardControl";

        }


        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Drag the answers between colored boxes until you are happy with the answer.");
        }

        /// <summary>
        /// can be overriden
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }

        protected override void setQuestionToDisplay(Question value)
        {
            // A question whose answer detail is not DragDrop is ignored, and the previous question
            // stays displayed.
            if (value.answerDetail is DragDrop)
            {
                this._question = value;
                this._answer = (DragDrop)_question.answerDetail;
                UpdateLayout();
                Display();
            }
        }


        protected override void DisplayControl()
        {

            if (_question != null)
            {
                // All children are detached, but only DraggableItemControl children are disposed.
                // The others are removed from Controls without being disposed.
                StoryBoardItems.Clear();
                UserLocNonDragItems.Clear();
                AnswerDraggableItems.Clear();
                List<Control> oldItems = new List<Control>();
                foreach (Control old in this.Controls)
                {
                    oldItems.Add(old);
                }
                this.Controls.Clear();
                foreach (Control old in oldItems)
                {
                    if (old is DraggableItemControl)
                    {
                        old.Dispose();
                    }
                }
                

                
               // Scaling only shrinks. Example: MinSize 800x600 in a 400x450 answer area gives
               // widthScale 0.5 and heightScale 0.75. The smaller value, 0.5, is used, so the size
               // becomes 400x300. When both dimensions fit, displayScale stays 1.0.
               Size mySize= _answer.MinSize;

                displayScale = 1.0;
                // if panel width and height are smaller than the question specified dimensions, we have to scale it down 
                if (parentCtrl != null)
                {
                    if (parentCtrl.WidthAnswer < mySize.Width || parentCtrl.HeightAnswer < mySize.Height)
                    {
                        double widthScale = (double)parentCtrl.WidthAnswer / (double)mySize.Width;
                        double heightScale = (double)parentCtrl.HeightAnswer / (double)mySize.Height;
                        if (widthScale < heightScale)
                        {
                            displayScale = widthScale;
                        }
                        else
                        {
                            displayScale = heightScale;
                        }
                        mySize = new Size((int)(mySize.Width * displayScale), (int)(mySize.Height * displayScale));
                        if (this.BackgroundImage != null)
                        {
                            // If BackgroundImage is not the scaled copy made here, it is taken as
                            // a new original. Otherwise the stored original is rescaled again.
                            if (this.BackgroundImage != scaledBackground)
                            {
                                originalBackground = this.BackgroundImage;
                            }
                            Size resizeImageTo = new Size((int)(originalBackground.Width * displayScale), (int)(originalBackground.Height * displayScale));
                            // The previous scaled copy is disposed only after the new one has been
                            // assigned, so BackgroundImage never refers to a disposed image.
                            Image oldScaled = scaledBackground;
                            scaledBackground = DrawingUtils.resizeImage(originalBackground, resizeImageTo);
                            this.BackgroundImage = scaledBackground;
                            if (oldScaled != null)
                            {
                                oldScaled.Dispose();
                            }
                        }
                    }
                }

                this.MinimumSize = mySize;
                this.Size = MinimumSize;


                this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
                this.BackColor = _answer.BackColor;

                // User answers and answers are added before the storyboard items, and each
                // storyboard item is then moved to the last child index. In WinForms z-order that
                // is the back, so draggable items paint over the backgrounds.
                addUserAnswers(_answer.UserAnswers);
                
                addAnswers(_answer.Answers);

                if (_answer.Storyboard != null)
                { 

                    foreach (ItemLocation itemLocation in _answer.Storyboard)
                    {
                        DraggableItemControl item = new DraggableItemControl(_answer.massStore, itemLocation,
                            DraggableType.BACKGROUND, false, false, this.displayScale, this.Font);
                       
                        item.ForeColor = _answer.ForeColor;
                        this.Controls.Add(item);
                        this.Controls.SetChildIndex(item, this.Controls.Count - 1);

                        StoryBoardItems.Add(item);

                        // MaxWidth and MaxHeight take the larger of their current value and this
                        // item's right or bottom edge. They are not reset in this method.
                        MaxWidth = (MaxWidth < item.Right) ? item.Right : MaxWidth;
                        MaxHeight = (MaxHeight < item.Bottom) ? item.Bottom : MaxHeight;
                    }
                }

            }
            
            // This layout notification is raised even when no question is set.
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
            
        }




        /// <summary>
        /// user items to drag
        /// </summary>
        /// <param name="UserAnswers"></param>
        protected void addUserAnswers(List<ItemLocation> UserAnswers)
        {
           
            // Each user answer becomes a USER item with the answer's ForeColor and drag handlers.
            // Adding it to UserLocNonDragItems is what makes it a drop target.
            foreach (ItemLocation itemLocation in UserAnswers)
            {
                DraggableItemControl item = new DraggableItemControl(_question.answerDetail.massStore, itemLocation,
                    DraggableType.USER, false, false, this.displayScale, this.Font);
                item.ForeColor = _question.answerDetail.ForeColor;
                this.Controls.Add(item);
                AddHandlers(item);
                UserLocNonDragItems.Add(item);

                MaxWidth = (item.Right > MaxWidth) ? item.Right : MaxWidth;
                MaxHeight = (item.Bottom > MaxHeight) ? item.Bottom : MaxHeight;
            }

        }

        protected void addAnswers(List<ItemLocation> Answers)
        {
            
            // Answer items get drag handlers but no ForeColor from the answer detail, and they are
            // not in UserLocNonDragItems, so dropping onto them swaps nothing.
            foreach (ItemLocation itemLocation in Answers)
            {
                DraggableItemControl item = new DraggableItemControl(_question.answerDetail.massStore, itemLocation,
                    DraggableType.ANSWER, false, false, this.displayScale, this.Font);
                this.Controls.Add(item);
                AddHandlers(item);
                AnswerDraggableItems.Add(item);

                MaxWidth = (item.Right > MaxWidth) ? item.Right : MaxWidth;
                MaxHeight = (item.Bottom > MaxHeight) ? item.Bottom : MaxHeight;
            }

        }

        private bool lockDisplay4Mark;

        /// <summary>
        /// lockDisplayforMarking only changes children that already exist, so this check keeps
        /// items created while the display is locked from being draggable.
        /// </summary>
        private void AddHandlers(DraggableItemControl c)
        {
            if (lockDisplay4Mark)
            {
                c.Draggable = false;
            }
            c.ItemMouseMove += new MouseEventHandler(c_ItemMouseMove);
            c.ItemMouseDown += new MouseEventHandler(c_ItemMouseDown);
            c.ItemMouseUp += new MouseEventHandler(c_ItemMouseUp);
        }

        void c_ItemMouseMove(object sender, MouseEventArgs e)
        {
            DraggableItemControl c = sender as DraggableItemControl;
            if (c != null)
            {
                if (c.Dragging)
                {
                    Log.LogMessage("exam.client.DDsuper", LogLevel.DEBUG, "dragging item start loc=" + c.Location);
                    Point p = c.Location;
                    // Offsets the item by the mouse's displacement from the press point. Example:
                    // press at (10,10) and mouse now at (15,12) moves the item by (5,2). The
                    // result is then clamped to this control.
                    p.Offset(e.Location.X - previousLocation.X, e.Location.Y - previousLocation.Y);
                    c.Location = ValidateLocation(p, c);
                    c.BringToFront();
                    Log.LogMessage("exam.client.DDsuper", LogLevel.DEBUG, "dragging item start loc=" + c.Location);
                }
            }

        }



        void c_ItemMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl c = sender as DraggableItemControl;
            if (c != null)
            {
                if (c.Dragging)
                {
                    // The placeholder is made at press time and closed on release.
                    c.GeneratePlaceholder();
                    previousLocation = e.Location;
                    originalLocation = c.Location;
                }
            }
        }

        void c_ItemMouseUp(object sender, MouseEventArgs e)
        {
            // While LockedNoMoreAnswers is set, a release does nothing: no swap, no placeholder
            // close, no snap back.
            if (!LockedNoMoreAnswers)
            {
                DraggableItemControl c = sender as DraggableItemControl;
                if (c != null)
                {
                    if (c.Dragging)
                    {
                        Log.LogMessage("exam.client.DDsuper", LogLevel.DEBUG, "dragItem bounds=" + c.Bounds);
                        // Only the first other user item whose bounds intersect the dragged item's
                        // bounds is swapped. The break stops the search there, and the dragged
                        // item itself is skipped.
                        foreach (DraggableItemControl r in UserLocNonDragItems)
                        {
                            Log.LogMessage("exam.client.DDsuper", LogLevel.DEBUG, "r bounds=" + r.Bounds);
                            if (c.Bounds.IntersectsWith(r.Bounds))
                            {

                                if (r != c)
                                {
                                    r.swapItemObj(c);
                                    break;
                                }
                            }
                        }

                        // The dragged item always returns to where it was pressed, so the
                        // swapItemObj call is the only lasting effect of a drop.
                        c.closePlaceholder();
                        c.Location = originalLocation;
                    }
                }
            }
        }

        /// <summary>
        /// Clamps the item inside its parent. The left and top checks run first, then the right and
        /// bottom ones. Example: with a parent 300 wide and an item 50 wide, X=280 becomes 250. An
        /// item wider than its parent ends up with a negative X.
        /// </summary>
        private Point ValidateLocation(Point p, Control sender)
        {
            Control parent = sender.Parent;

            if (p.X < 0)
                p.X = 0;
            if (p.Y < 0)
                p.Y = 0;
            if ((p.X + sender.Width) > parent.Width)
                p.X = parent.Width - sender.Width;
            if ((p.Y + sender.Height) > parent.Height)
                p.Y = parent.Height - sender.Height;
            return p;
        }

        protected void DragDropBackgroundControl_Paint(object sender, PaintEventArgs e)
        {
            Rectangle r;
            // Each hidden user item gets a 2-pixel outline in Theme.DragDropUserCol, inset by one
            // pixel so the line stays inside the item's bounds.
            foreach (DraggableItemControl c in UserLocNonDragItems)
            {
                if (!c.Visible)
                {
                    r = c.Bounds;
                    r.Inflate(-1, -1);
                    e.Graphics.DrawRectangle(new Pen(Theme.DragDropUserCol, 2f), r);
                }
            }
        }



        /// <summary>
        /// Update the layout of the question control
        /// </summary>
        protected override void UpdateLayoutControl()
        {

        }

        /// <summary>
        /// Sets Draggable on every current DraggableItemControl child, storyboard items included.
        /// It also stores the flag so that items added later by AddHandlers follow it.
        /// </summary>
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            DraggableItemControl c;
            foreach (Control ct in this.Controls)
            {
                c = ct as DraggableItemControl;
                if (c != null)
                {
                    c.Draggable = !lockDisplay;
                }
            }

            this.lockDisplay4Mark = lockDisplay;
        }

        /// <summary>
        /// for clean up tasks.
        /// </summary>
        protected override void ControlShutDown()
        {
            // Walks Controls from the end, so removing an item does not shift the ones still to
            // visit.
            for (int i = this.Controls.Count - 1; i >= 0; i--)
            {
                // Only DraggableItemControl children are removed and disposed. Other children
                // stay.
                Control c = this.Controls[i];
                if (c is DraggableItemControl)
                {
                    this.Controls.Remove(c);
                    c.Dispose();
                }
            }
        }

        #region Windows Form Designer generated code
        
        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only the designer container is disposed here. Child items are disposed by
            // ControlShutDown or DisplayControl.
            if (disposing && (components != null))
            {
                components.Dispose();
            }           
            base.Dispose(disposing);
        }


        private System.ComponentModel.IContainer components;

        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // DragDropStoryboardControl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.MinimumSize = new System.Drawing.Size(150, 150);
            this.Paint += new PaintEventHandler(DragDropBackgroundControl_Paint);
           
           
            this.ResumeLayout(false);
            

        }
        #endregion
        #endregion

    }
}
