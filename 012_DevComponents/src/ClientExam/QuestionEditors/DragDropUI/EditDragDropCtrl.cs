/*
 * Edits a drag-and-drop question by rebuilding child DraggableItemControls from the DragDrop
 * answer's Storyboard, Answers, CorrectAnswers and UserAnswers lists, with the mode set by
 * ViewOnly deciding which items get mouse handlers. In the fixed, locations and answers modes an
 * item is dragged with magnetic snapping, a drop that overlaps another item is undone by a
 * rebuild, and an accepted drop writes the new location back to its ItemLocation and stores the
 * answer. In correct mode the answer locations are not controls but rectangles painted from a
 * cached bitmap, and dropping an answer option on one adds a CORRECT item sized to that rectangle.
 * A shared context menu deletes the item held in its Tag, either directly or through the edit
 * panel for the active mode. GetEditPanels must have run before a delete in locations, fixed or
 * answers mode, because only it assigns those panel fields.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.UserControls.Draggable;
using examlib.UserControls;
using examlib.Usercontrols;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.DragDropEditPanels;
using examlib.UserControls.DragDropUI;
using stores;
using utils;

namespace ClientExam.QuestionEditors.DragDropUI
{
    /// <summary>
    /// Editor for a DragDrop question.  Lets the author place fixed story items,
    /// answer options and answer locations, and mark the correct answers by
    /// dragging answer options into the answer locations.
    /// </summary>
    public class EditDragDropCtrl : DragDropControl, IEditMode
    {
        #region Variables

        /// <summary>
        /// Bitmap of the answer-location rectangles, built lazily by the Paint handler at the
        /// control's size at that moment and drawn only in correct mode; resetCacheImg disposes it
        /// so the next paint rebuilds it.
        /// </summary>
        private Image _cacheImage = null;
        /// <summary>
        /// The panel fields stay null until GetEditPanels runs, and deleteTool_Click relies on
        /// three of them to remove items.
        /// </summary>
        private EditPanelDragDropLocations editPanelLocations;
        private EditPanelDragDropCorrect editPanelCorrect;
        private EditPanelDragDropAnswers editPanelAnswers;
        private EditPanelDragDropStory editPanelStory;

        //answerView decides which components the user can edit.
        //If none, nothing can be edited.
        private bool EditLocations = false;
        /// <summary>
        /// ViewOnly resets all four mode flags and then sets at most one, so DisplayControl and the
        /// mouse handlers only ever see a single active mode.
        /// </summary>
        private bool EditAnswers = false;
        private bool EditFixed = false;
        // edit correct locations.
        private bool EditCorrect = false;

        //list of draggable controls
        private List<DraggableItemControl> storyCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// Tracking lists are cleared and refilled on every rebuild; the snapping code uses
        /// storyCtrls, UserCtrls and answerCtrls as the set of items to snap against.
        /// </summary>
        private List<DraggableItemControl> answerCtrls = new List<DraggableItemControl>();
        private List<DraggableItemControl> UserCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// Answer-location rectangles used for drop hit tests in correct mode; DisplayControl adds
        /// them there and the Paint handler clears and refills them whenever it rebuilds the cache.
        /// </summary>
        private List<Rectangle> userLocations = new List<Rectangle>();
        // correct answer edit items.
        private List<DraggableItemControl> corrCtrls = new List<DraggableItemControl>();
        /// <summary>
        /// Mouse position recorded on mouse down; each move offsets the item by the difference from
        /// it, e.g. a press at (5,5) and a move event at (9,7) shifts the item 4 right and 2 down.
        /// </summary>
        private Point EditPrevLocation = new Point(-1, -1);
        /// <summary>
        /// Same role as EditPrevLocation, but for drags in correct mode, where the mouse-up handler
        /// also applies the offset once more before testing for a hit.
        /// </summary>
        private Point CorrPrevLocation = new Point(-1, -1);
        // The location of a userAnswer when it is first clicked in EditCorrect mode.
        private Point originalLocation = new Point(-1, -1);
        //right click menus
        private ContextMenuStrip rightClickMenu;
        /// <summary>
        /// Its Tag holds the ItemLocation of the item that was right-clicked, and deleteTool_Click
        /// removes that item.
        /// </summary>
        private ToolStripMenuItem deleteItem;


        // designer components
        private System.ComponentModel.IContainer components = null;
        #endregion

        /// <summary>
        /// Constructor for design-time
        /// </summary>
        public EditDragDropCtrl()
        {
            // Paint is hooked here rather than in InitializeComponent, so the cached location
            // rectangles are drawn beneath the child controls.
            InitializeComponent();
            this.Paint += backgroundPanel_Paint;
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            rightClickMenu.Size = new System.Drawing.Size(153, 48);

            deleteItem.Size = new System.Drawing.Size(152, 22);
            // The menu text comes from ClientShell's phrase lookup, so the label follows the
            // client language.
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += deleteTool_Click;
            //add hide action to the context strip
            rightClickMenu.MouseLeave += rightClickMenu_MouseLeave;
        }

        /// <summary>
        /// Each location rectangle is shrunk by one pixel on every side before drawing, so a
        /// location at (10,10) sized 50x20 is drawn as (11,11) sized 48x18 and sits inside the
        /// item's bounds. The cache is built in every mode but drawn only in correct mode, because
        /// in the other modes the locations are shown as real USER controls.
        /// </summary>
        private void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            if (_cacheImage == null)
            {
                Bitmap newCache = new Bitmap(this.Size.Width, this.Size.Height);
                using (Graphics newGraphics = Graphics.FromImage(newCache))
                {
                    // Cleared first because DisplayControl may already have added the same
                    // rectangles in correct mode; without this each rectangle would be hit-tested
                    // twice.
                    userLocations.Clear();
                    //draw usercolour on top of the background
                    foreach (ItemLocation locs in _answer.UserAnswers)
                    {
                        Rectangle r = new Rectangle(locs.Location, locs.Size);
                        userLocations.Add(r);
                        r.Inflate(-1, -1);
                        DrawingUtils.DrawRectangle(examdata.Theme.DragDropUserCol, newGraphics, r);
                    }
                }
                _cacheImage = newCache;
            }
            if (_cacheImage != null && EditCorrect)
            {
                e.Graphics.DrawImageUnscaled(_cacheImage, 0, 0);
            }
        }

        /// <summary>
        /// Disposes the old bitmap before dropping the reference, then invalidates so the next
        /// paint rebuilds the rectangles from the current UserAnswers at the current size.
        /// </summary>
        public void resetCacheImg()
        {
            if (_cacheImage != null)
            {
                _cacheImage.Dispose();
            }
            _cacheImage = null;
            Invalidate();
        }
        #region External Class Methods
        /// <summary>
        /// Sets the question to display if it holds a DragDrop answer.
        /// </summary>
        /// <param name="value"></param>
        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
        {
            // A null question, or one whose answer is not a DragDrop, is ignored, and the previous
            // _question and _answer stay in place.
            if (value != null && value.answerDetail is examdata.client.examProperties.answers.DragDrop)
            {
                _question = value;
                _answer = (examdata.client.examProperties.answers.DragDrop)_question.answerDetail;
            }
        }

        #region Edit Panel Overloads

        /// <summary>
        /// Each call builds a new set of panels and replaces the fields, so deletes go through the
        /// latest set. The correct panel is created empty and then given the answer through init.
        /// The array order is answers, locations, correct, story, background image.
        /// </summary>
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            editPanelLocations = new EditPanelDragDropLocations(this._answer, this);
            editPanelAnswers = new EditPanelDragDropAnswers(this._answer, this);
            editPanelStory = new EditPanelDragDropStory(this._answer, this);
            editPanelCorrect = new EditPanelDragDropCorrect();
            editPanelCorrect.init(this._answer, this);
            return new SuperEditPanel[] { editPanelAnswers, editPanelLocations, 
                editPanelCorrect, editPanelStory, new EditPanelGenericBackImg(_answer, this)};
        }

        #endregion

        /// <summary>
        /// With the background panel showing, AnswerView.None matches no case in ViewOnly, so every
        /// mode flag stays false and no item gets edit handlers.
        /// </summary>
        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);
        }
        #endregion
        #region Control Handling

        internal void ViewOnly(AnswerView val)
        {
            // The menu and its Tag are cleared before the mode changes, because deleteTool_Click
            // chooses which list to delete from by the current mode flags.
            HideContextMenu();
            //reset locations booleans to display proper answer screen.
            this.EditCorrect = false;
            this.EditLocations = false;
            this.EditAnswers = false;
            this.EditFixed = false;
            // Any value without a case, such as None, leaves all four flags false, and the rebuild
            // then shows every item without editing handlers.
            switch (val)
            {
                case AnswerView.Fixed:
                    this.EditFixed = true;
                    break;
                case AnswerView.Locations:
                    this.EditLocations = true;
                    break;
                case AnswerView.Answers:
                    this.EditAnswers = true;
                    break;
                case AnswerView.Correct:
                    this.EditCorrect = true;
                    break;
            }
            Display();
        }

        /// <summary>
        /// Each time the control becomes visible it subscribes to the parent's resize and rebuilds
        /// the display.
        /// </summary>
        private void DragDropEdit_VisibleChanged(object sender, EventArgs e)
        {
            if (Visible)
            {
                if (Parent != null)
                {
                    Parent.SizeChanged += new EventHandler(Parent_SizeChanged);
                }
                Display();
            }
        }

        /// <summary>
        /// In correct mode a parent resize leaves this control's size alone; in the other modes it
        /// is snapped back to the answer's MinSize.
        /// </summary>
        private void Parent_SizeChanged(object sender, EventArgs e)
        {
            if (!EditCorrect)
            {
                setSize();
            }
        }

        /// <summary>
        /// Set Size from minsize
        /// </summary>
        private void setSize()
        {
            // Both the minimum size and the actual size are set to the stored MinSize, so the
            // control is exactly that large.
            this.MinimumSize = _answer.MinSize;
            Size = this.MinimumSize;
        }

        /// <summary>
        /// Recalculates the minimum size.  Grows minsize to fit all items.
        /// </summary> 
        public override void calcMinSize()
        {
            // MinSize only grows: each item's right and bottom edges are checked separately
            // against it. For example, a MinSize of 400x300 with an item at (350,280) sized 100x40
            // becomes 450x300 and then 450x320.
            base.calcMinSize();
            List<ItemLocation> things = new List<ItemLocation>(_answer.Answers);
            things.AddRange(_answer.UserAnswers);
            things.AddRange(_answer.Storyboard);
            foreach (ItemLocation item in things)
            {
                if ((item.Location.X + item.Width) > _answer.MinSize.Width)
                {
                    _answer.MinSize = new Size(item.Location.X + item.Width, _answer.MinSize.Height);
                }
                if ((item.Location.Y + item.Height) > _answer.MinSize.Height)
                {
                    _answer.MinSize = new Size(_answer.MinSize.Width, item.Location.Y + item.Height);
                }
            }
        }

        /// <summary>
        /// Rebuilds every child item from the answer model for the current mode; the mode decides
        /// which items get edit or correct handlers and which list is brought to the front.
        /// </summary>
        protected override void DisplayControl()
        {
            if (_question != null)
            {
                //Remove handlers
                foreach (Control item in Controls)
                {
                    if (item is DraggableItemControl)
                    {
                        // Both handler sets are removed whatever the current mode is; removing a
                        // delegate that was never added does nothing, and a new delegate for the
                        // same method and target still matches the subscribed one.
                        RemoveEditHandlers(item as DraggableItemControl);
                        RemoveCorrectHandlers(item as DraggableItemControl);
                    }
                }
                //remove all controls
                Control[] oldCtrls = new Control[Controls.Count];
                // The children are copied to an array first because Controls.Clear empties the
                // collection that the deferred disposal needs to walk.
                Controls.CopyTo(oldCtrls, 0);
                this.Controls.Clear();
                // Disposal is deferred while a handle exists because a rebuild can run inside an
                // old item's own mouse handler.
                MethodInvoker disposeOld = delegate
                {
                    foreach (Control old in oldCtrls)
                    {
                        if (old is DraggableItemControl)
                        {
                            old.Dispose();
                        }
                    }
                };
                // BeginInvoke posts the disposal to the message loop, so an item whose own
                // mouse-up handler triggered this rebuild is still usable until that handler
                // returns. Without a window handle there is no message loop to post to, so
                // disposal happens at once.
                if (IsHandleCreated)
                    BeginInvoke(disposeOld);
                else
                    disposeOld();
                //clear local lists
                answerCtrls.Clear();
                storyCtrls.Clear();
                UserCtrls.Clear();
                corrCtrls.Clear();
                userLocations.Clear();
                //re-apply font
                this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
                //draw background story pieces
                foreach (ItemLocation story in _answer.Storyboard)
                {
                    DraggableItemControl item = new DraggableItemControl(_answer.massStore, story, DraggableType.BACKGROUND, !EditCorrect, EditFixed, 1, Font);
                    this.Controls.Add(item);
                    if (EditFixed)
                    {
                        AddEditHandlers(item);
                    }

                    storyCtrls.Add(item);
                    // In correct mode MaxWidth and MaxHeight are only raised here to the furthest
                    // right and bottom edges seen, never lowered.
                    if (EditCorrect)
                    {
                        if (MaxWidth < item.Right)
                        {
                            MaxWidth = item.Right;
                        }
                        if (MaxHeight < item.Bottom)
                        {
                            MaxHeight = item.Bottom;
                        }
                    }
                }
                //draw answer options
                foreach (ItemLocation answerbits in _answer.Answers)
                {
                    // Answer options also get correct handlers in correct mode, so they can be
                    // dragged onto an answer location to create a correct answer.
                    DraggableItemControl item = new DraggableItemControl(_answer.massStore, answerbits, DraggableType.ANSWER, !EditCorrect, EditAnswers || EditCorrect, 1, Font);
                    this.Controls.Add(item);
                    if (EditAnswers)
                    {
                        AddEditHandlers(item);
                    }
                    if (EditCorrect)
                    {
                        AddCorrectHandlers(item);
                    }
                    answerCtrls.Add(item);
                    if (EditCorrect)
                    {
                        if (MaxWidth < item.Right)
                        {
                            MaxWidth = item.Right;
                        }
                        if (MaxHeight < item.Bottom)
                        {
                            MaxHeight = item.Bottom;
                        }
                    }
                }
                //if editing correct options, draw them over user controls.
                if (EditCorrect)
                {
                    // Correct answers exist as controls only in correct mode; in the other modes
                    // they stay in the model but are not shown.
                    foreach (ItemLocation answer in _answer.CorrectAnswers)
                    {
                        DraggableItemControl item = new DraggableItemControl(_answer.massStore, answer, DraggableType.CORRECT, EditCorrect, EditCorrect, 1, Font);
                        this.Controls.Add(item);
                        if (MaxWidth < item.Right)
                        {
                            MaxWidth = item.Right;
                        }
                        if (MaxHeight < item.Bottom)
                        {
                            MaxHeight = item.Bottom;
                        }
                        AddCorrectHandlers(item);
                        corrCtrls.Add(item);
                    }
                }

                // draw the answer locations, or keep their rectangles when editing correct answers
                foreach (ItemLocation userAnswer in _answer.UserAnswers)
                {
                    // In correct mode the locations are kept as rectangles instead of controls, so
                    // answer options can be dropped over them and hit-tested against
                    // userLocations.
                    if (!EditCorrect)
                    {
                        DraggableItemControl item = new DraggableItemControl(_answer.massStore, userAnswer, DraggableType.USER, EditLocations, EditLocations, 1, Font);
                        this.Controls.Add(item);
                        if (EditLocations)
                        {
                            AddEditHandlers(item);
                        }
                        UserCtrls.Add(item);
                    }
                    else
                    {
                        userLocations.Add(new Rectangle(userAnswer.Location, userAnswer.Size));
                    }
                    if (EditCorrect)
                    {
                        // Location extents are computed from the model's location and size,
                        // because in correct mode no control exists for a location.
                        if (MaxWidth < (userAnswer.Location.X + userAnswer.Size.Width))
                        {
                            MaxWidth = userAnswer.Location.X + userAnswer.Size.Width;
                        }
                        if (MaxHeight < (userAnswer.Location.Y + userAnswer.Size.Height))
                        {
                            MaxHeight = userAnswer.Location.Y + userAnswer.Size.Height;
                        }
                    }
                }
                //bring the controls being edited to the front.
                List<DraggableItemControl> bringFront = new List<DraggableItemControl>();
                if (EditFixed)
                {
                    bringFront = storyCtrls;
                }
                else if (EditLocations)
                {
                    bringFront = UserCtrls;
                }
                else if (EditAnswers)
                {
                    bringFront = answerCtrls;
                }
                else if (EditCorrect)
                {
                    bringFront = corrCtrls;
                }
                foreach (DraggableItemControl DIC in bringFront)
                {
                    DIC.BringToFront();
                }
                // The size is reset to MinSize after the items are placed.
                setSize();
                if (EditCorrect)
                {
                    // In correct mode the cache is discarded so the location rectangles are
                    // redrawn at the new size.
                    resetCacheImg();
                }
                OnLayoutAnswerControl(new object(), EventArgs.Empty);
            }
        }
        #endregion

        #region Edit answerview handling

        /// <summary>
        /// Edit handlers are attached to story items, answer options or locations, depending on the
        /// mode.
        /// </summary>
        private void AddEditHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove += new MouseEventHandler(c_EditMouseMove);
            c.ItemMouseDown += new MouseEventHandler(c_EditMouseDown);
            c.ItemMouseUp += new MouseEventHandler(c_EditMouseUp);
        }

        private void RemoveEditHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove -= new MouseEventHandler(c_EditMouseMove);
            c.ItemMouseDown -= new MouseEventHandler(c_EditMouseDown);
            c.ItemMouseUp -= new MouseEventHandler(c_EditMouseUp);
        }

        /// <summary>
        /// While dragging, the item's new position is its current location plus the mouse delta.
        /// Unless Alt is held, that position is snapped to every other story item, location and
        /// answer option. Eight checks compare an edge of the moved item with an edge of the other
        /// one, each using a strict window of snapToGridAllowance. Later checks and later items
        /// overwrite earlier snaps.
        /// </summary>
        private void c_EditMouseMove(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null && mover.Dragging)
            {
                utils.Log.LogMessage("exam.client.editDDstoryAns", LogLevel.INFO, "dragging item start loc - drag={0} e={1} prev={2}", mover.Location, e.Location, EditPrevLocation);
                //drag offset magnetic snap settings.
                Point moveLoc = mover.Location;
                moveLoc.Offset(e.Location.X - EditPrevLocation.X, e.Location.Y - EditPrevLocation.Y);
                if ((Control.ModifierKeys & Keys.Alt) == 0)
                {
                    List<DraggableItemControl> snap = new List<DraggableItemControl>();
                    snap.AddRange(storyCtrls);
                    snap.AddRange(UserCtrls);
                    snap.AddRange(answerCtrls);
                    foreach (DraggableItemControl other in snap)
                    {
                        // The casts to object make this a reference comparison, so the item being
                        // dragged never snaps to itself.
                        if ((object)mover != (object)(other))
                        {
                            // For example, a moved left edge of 103 against another item's left
                            // edge of 100 snaps to 100 whenever the allowance is greater than 3.
                            if (moveLoc.X > other.Location.X - StaticValues.snapToGridAllowance && moveLoc.X < other.Location.X + StaticValues.snapToGridAllowance)
                            {
                                moveLoc.X = other.Location.X;
                            }
                            if (moveLoc.Y > other.Location.Y - StaticValues.snapToGridAllowance && moveLoc.Y < other.Location.Y + StaticValues.snapToGridAllowance)
                            {
                                moveLoc.Y = other.Location.Y;
                            }
                            if (moveLoc.X > other.Location.X + other.Size.Width - StaticValues.snapToGridAllowance && moveLoc.X < other.Location.X + other.Size.Width + StaticValues.snapToGridAllowance)
                            {
                                moveLoc.X = other.Location.X + other.Size.Width;
                            }
                            if (moveLoc.Y > other.Location.Y + other.Size.Height - StaticValues.snapToGridAllowance && moveLoc.Y < other.Location.Y + other.Size.Height + StaticValues.snapToGridAllowance)
                            {
                                moveLoc.Y = other.Location.Y + other.Size.Height;
                            }
                            if (((moveLoc.X + mover.Size.Width) > other.Location.X - StaticValues.snapToGridAllowance) && ((moveLoc.X + mover.Size.Width) < other.Location.X + StaticValues.snapToGridAllowance))
                            {
                                moveLoc.X = other.Location.X - mover.Size.Width;
                            }
                            if ((moveLoc.Y + mover.Size.Height) > other.Location.Y - StaticValues.snapToGridAllowance && (moveLoc.Y + mover.Size.Height) < (other.Location.Y + StaticValues.snapToGridAllowance))
                            {
                                moveLoc.Y = other.Location.Y - mover.Size.Height;
                            }
                            if (((moveLoc.X + mover.Size.Width) > other.Location.X + other.Size.Width - StaticValues.snapToGridAllowance) && ((moveLoc.X + mover.Size.Width) < other.Location.X + other.Size.Width + StaticValues.snapToGridAllowance))
                            {
                                moveLoc.X = other.Location.X + other.Size.Width - mover.Size.Width;
                            }
                            if ((moveLoc.Y + mover.Size.Height) > other.Location.Y + other.Size.Height - StaticValues.snapToGridAllowance && (moveLoc.Y + mover.Size.Height) < (other.Location.Y + other.Size.Height + StaticValues.snapToGridAllowance))
                            {
                                moveLoc.Y = other.Location.Y + other.Size.Height - mover.Size.Height;
                            }
                        }
                    }
                }
                // end magnetic snap
                //make sure item stays within bounds of this control.
                moveLoc = DrawingUtils.ValidateLocation(moveLoc, mover);
                mover.Location = moveLoc;
                // Raising the item keeps it visible above anything it passes over during the drag.
                mover.BringToFront();
                utils.Log.LogMessage("exam.client.editDDstoryAns", LogLevel.INFO, "dragging item end loc={0} val={1}", mover.Location, mover.Value.Location);
            }
        }

        private void c_EditMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null && mover.Dragging)
            {
                // AutoSize is switched on only while a drag is in progress; the left-button
                // release turns it off again.
                this.AutoSize = true;
                EditPrevLocation = e.Location;
            }
        }

        /// <summary>
        /// A right release opens the delete menu for any item with edit handlers, whether or not it
        /// was being dragged. A left release ends a drag: a drop overlapping another item is
        /// undone, and an accepted drop is written back to the model and stored.
        /// </summary>
        private void c_EditMouseUp(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null)
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right)
                {
                    ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = mover.Value;
                    rightClickMenu.Show();
                    Point menuLoc = new Point(Control.MousePosition.X, Control.MousePosition.Y);
                    // The menu is shifted 10 pixels up and left of the pointer so the pointer
                    // starts inside it; otherwise the MouseLeave handler could hide it straight
                    // away.
                    menuLoc.Offset(-10, -10);
                    rightClickMenu.Location = menuLoc;
                }
                else if (mover.Dragging && e.Button == System.Windows.Forms.MouseButtons.Left)
                {
                    this.AutoSize = false;
                    utils.Log.LogMessage("exam.client.editDDstoryAns", LogLevel.INFO, "finish dragging item stloc={0} - {1}", mover.Location, e.Location);
                    ItemLocation boundto = mover.Value;
                    if (boundto != null)
                    {
                        List<ItemLocation> positions = new List<ItemLocation>(_answer.Answers);
                        positions.AddRange(_answer.UserAnswers);
                        positions.AddRange(_answer.CorrectAnswers);
                        positions.AddRange(_answer.Storyboard);
                        // Holding Alt skips the overlap test. On an overlap the rebuild recreates
                        // every item from the model, whose location has not yet been changed, so
                        // the dragged item jumps back.
                        if ((Control.ModifierKeys & Keys.Alt) == 0 && DrawingUtils.CheckForAnyIntersection(mover.Bounds, mover.Value, positions))
                        {
                            Display();
                            return;
                        }
                        positions.Clear();
                        // if a location item is moved, move the correct answer placed in it along.
                        if (mover.itemType == DraggableType.USER)
                        {
                            for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
                            {
                                if (_answer.CorrectAnswers[i].Location == boundto.Location)
                                {
                                    _answer.CorrectAnswers[i].Location = mover.Location;
                                    break;
                                }
                            }
                        }
                        boundto.Location = mover.Location;

                        //set minimum size.
                        calcMinSize();
                        this.MinimumSize = _answer.MinSize;
                        _answer.updateMeInStore();
                    }
                }
            }
        }

        #endregion
        #region Correct answerview handling

        /// <summary>
        /// Correct handlers go on answer options and CORRECT items, and only while correct mode is
        /// active.
        /// </summary>
        private void AddCorrectHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove += new MouseEventHandler(c_CorrMouseMove);
            c.ItemMouseDown += new MouseEventHandler(c_CorrMouseDown);
            c.ItemMouseUp += new MouseEventHandler(c_CorrMouseUp);
        }

        private void RemoveCorrectHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove -= new MouseEventHandler(c_CorrMouseMove);
            c.ItemMouseDown -= new MouseEventHandler(c_CorrMouseDown);
            c.ItemMouseUp -= new MouseEventHandler(c_CorrMouseUp);
        }

        /// <summary>
        /// Unlike edit mode, there is no snapping here and only the left button drags; the item
        /// still moves by the delta from CorrPrevLocation.
        /// </summary>
        private void c_CorrMouseMove(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null && mover.Dragging && e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                utils.Log.LogMessage("exam.client.editDDstorycorr", LogLevel.INFO, "dragging item start loc={0} - {1}", mover.Location, e.Location);
                Point newLoc = mover.Location;
                newLoc.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);
                mover.Location = DrawingUtils.ValidateLocation(newLoc, mover);
                mover.BringToFront();
                utils.Log.LogMessage("exam.client.editDDstorycorr", LogLevel.INFO, "dragging item end loc={0}", mover.Location);
            }
        }

        private void c_CorrMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null && mover.Dragging && e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                // The drag start position is saved so that mouse-up can return the item there when
                // the drop misses every location, or when the item is an answer option.
                mover.GeneratePlaceholder();
                CorrPrevLocation = e.Location;
                originalLocation = mover.Location;
            }
        }

        /// <summary>
        /// A right release opens the delete menu only for CORRECT items, so answer options cannot
        /// be deleted from this view. A left release checks the userLocations rectangles in order,
        /// and the first one that intersects the dropped item decides the result.
        /// </summary>
        private void c_CorrMouseUp(object sender, MouseEventArgs e)
        {
            DraggableItemControl mover = sender as DraggableItemControl;
            if (mover != null)
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right && mover.itemType == DraggableType.CORRECT)
                {
                    ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = mover.Value;
                    rightClickMenu.Show();
                    Point menuLoc = new Point(Control.MousePosition.X, Control.MousePosition.Y);
                    menuLoc.Offset(-10, -10);
                    rightClickMenu.Location = menuLoc;
                }
                else if (mover.Dragging && e.Button == System.Windows.Forms.MouseButtons.Left)
                {
                    Point moveLoc = mover.Location;
                    moveLoc.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);
                    mover.Location = DrawingUtils.ValidateLocation(moveLoc, mover);
                    bool done = false;
                    foreach (Rectangle user in userLocations)
                    {
                        if (user.IntersectsWith(mover.Bounds))
                        {
                            // A CORRECT item dropped on a location other than its own is removed
                            // here and recreated below, sized to the new rectangle.
                            foreach (DraggableItemControl corr in corrCtrls)
                            {
                                if ((object)corr == (object)mover && corr.Location != user.Location)
                                {
                                    removeCorrectAns(corr);
                                    break;
                                }
                            }
                            // Other correct answers already sitting in this rectangle are removed,
                            // except the first one that matches the dropped answer; it marks the
                            // drop as already done. Decrementing i makes up for the removal
                            // shifting the list.
                            for (int i = 0; i < corrCtrls.Count; i++)
                            {
                                if ((object)corrCtrls[i] != (object)mover && corrCtrls[i].Location == user.Location)
                                {
                                    if (!done && corrCtrls[i].itemMatches(mover.Value))
                                    {
                                        done = true;
                                        continue;
                                    }
                                    removeCorrectAns(corrCtrls[i]);
                                    i--;
                                }
                            }
                            if (!done)
                            {
                                // No matching answer was in the rectangle, so a new CORRECT item
                                // is made to fill it. This also stores the question and rebuilds
                                // the display while this handler is still running.
                                generateCorrectAns(mover, user);
                                done = true;
                            }
                            if (done)
                            {
                                break;
                            }
                        }
                    }
                    // The mover may already have been removed by the rebuild, but disposal is
                    // deferred, so closing its placeholder here is still allowed.
                    mover.closePlaceholder();
                    // if no hits or mover is ANSWER, put back in original location
                    if (!done || mover.itemType == DraggableType.ANSWER)
                    {
                        // An answer option always goes back to its place because only a copy lands
                        // in the location; a CORRECT item goes back only when the drop missed
                        // every location.
                        mover.Location = originalLocation;
                    }
                }
            }
        }

        /// <summary>
        /// Removes the answer from the model, from corrCtrls and from this control's children, so
        /// callers that loop over corrCtrls must allow for the list shrinking.
        /// </summary>
        private void removeCorrectAns(DraggableItemControl corr)
        {
            _answer.removeCorrectAnswer(corr.Value);
            corrCtrls.Remove(corr);
            Controls.Remove(corr);
        }

        private void generateCorrectAns(DraggableItemControl sender, Rectangle user)
        {
            // The new correct answer copies the location rectangle's position and size and the
            // dragged answer's Text and ImageID. A drop on a rectangle at (120,40) sized 80x30
            // gives an item at (120,40) sized 80x30.
            ItemLocation item = new ItemLocation(_answer.massStore, new Point(user.Location.X, user.Location.Y), new Size(user.Size.Width, user.Size.Height), sender.Value.Text, sender.Value.ImageID);
            DraggableItemControl ctrlItem = new DraggableItemControl(_answer.massStore, item, DraggableType.CORRECT, true, true, 1, Font);
            _answer.addCorrectAnswer(item);
            corrCtrls.Add(ctrlItem);
            this.Controls.Add(ctrlItem);
            // ItemUpdate stores the question and rebuilds every item, so the control created just
            // above is replaced by one built from the model.
            ItemUpdate();
            Invalidate();
        }
        private void ItemUpdate()
        {
            // The question is stored before the rebuild, so the display always reflects what was
            // saved.
            _question.updateMeInStore();
            Display();
        }
        #endregion
        #region misc controls handlers
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            HideContextMenu();
        }

        private void HideContextMenu()
        {
            // Clearing ContextMenuStrip stops ordinary right-clicks on this control from showing
            // the menu, and clearing the Tag stops a later click from deleting a stale item.
            ContextMenuStrip = null;
            deleteItem.Tag = null;
            rightClickMenu.Hide();
        }

        private void deleteTool_Click(object sender, EventArgs e)
        {
            // Nothing happens unless the Tag holds an ItemLocation. The active mode picks the
            // list: correct answers are removed from the model directly, while the other kinds go
            // through their edit panel, which exists only after GetEditPanels. The question is
            // then stored and the display rebuilt.
            if (deleteItem.Tag is ItemLocation)
            {
                if (EditCorrect)
                {
                    _answer.removeCorrectAnswer((ItemLocation)deleteItem.Tag);
                }
                else if (EditLocations)
                {
                    editPanelLocations.removeLocationItem((ItemLocation)deleteItem.Tag);
                }
                else if (EditFixed)
                {
                    editPanelStory.removeStoryItem((ItemLocation)deleteItem.Tag);
                }
                else if (EditAnswers)
                {
                    editPanelAnswers.removeAnswerItem((ItemLocation)deleteItem.Tag);
                }
                ItemUpdate();
            }
        }
        #endregion
        #region Designer generated code

        protected override void Dispose(bool disposing)
        {
            // Only the designer container is disposed here; child items are disposed through the
            // base class.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The control starts at 150x150 with AutoSize and automatic scaling off; hooking
        /// VisibleChanged is what triggers the first rebuild and the parent resize subscription.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // backgroundPanel
            // 
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSize = false;
            this.Location = new System.Drawing.Point(3, 3);
            this.Name = "EditDragDropCtrl";
            this.Size = new System.Drawing.Size(150, 150);
            this.VisibleChanged += new System.EventHandler(this.DragDropEdit_VisibleChanged);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }
}
