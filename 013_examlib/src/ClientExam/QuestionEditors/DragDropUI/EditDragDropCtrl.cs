/*
 * Provides the editing surface for a drag-and-drop question. It rebuilds child
 * DraggableItemControl instances for the storyboard, answers, user drop slots and correct-answer
 * mappings according to which single edit mode is active. ViewOnly switches the mode and
 * redisplays, and DisplayControl then creates the children and wires one of two handler sets. The
 * edit handlers move items with edge snapping and commit positions to the DragDrop model on
 * release; the correct handlers turn a drop onto a user slot into a correct-answer entry. In
 * correct mode the user slots are rectangles kept in userLocations and painted from a cached
 * bitmap instead of controls. GetEditPanels must run before the delete menu is used outside
 * correct mode, because deletion there goes through the panels it creates.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;
using examlib.UserControls.DragDropUI;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.DragDropEditPanels;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using examlib.UserControls.Draggable;
using System.Drawing;
using utils;

namespace ClientExam.QuestionEditors.DragDropUI
{
    public class EditDragDropCtrl : DragDropControl, examlib.UserControls.IEditMode
    {
        /// <summary>
        /// Bitmap of the user-slot outlines, built lazily by backgroundPanel_Paint at the control's
        /// size at that moment and discarded by resetCacheImg.
        /// </summary>
        private Image _cacheImage;

        /// <summary>
        /// Set by GetEditPanels; deleteTool_Click routes deletions for the locations, story and
        /// answers modes through these panels.
        /// </summary>
        private EditPanelDragDropLocations editPanelLocations;
        private EditPanelDragDropCorrect editPanelCorrect;
        private EditPanelDragDropAnswers editPanelAnswers;
        private EditPanelDragDropStory editPanelStory;

        /// <summary>
        /// Mode flags: ViewOnly clears all four and sets at most one, so all false means the plain
        /// background view.
        /// </summary>
        private bool EditLocations = false;
        private bool EditAnswers = false;
        private bool EditFixed = false;
        private bool EditCorrect = false;

        private ContextMenuStrip rightClickMenu;
        private ToolStripMenuItem deleteItem;
        private IContainer components;

        /// <summary>
        /// Per-group lists of the children created by DisplayControl; they are cleared and refilled
        /// on every rebuild, and userLocations is filled only in correct mode.
        /// </summary>
        private List<DraggableItemControl> storyCtrls = new List<DraggableItemControl>();
        private List<DraggableItemControl> answerCtrls = new List<DraggableItemControl>();
        private List<DraggableItemControl> UserCtrls = new List<DraggableItemControl>();
        private List<Rectangle> userLocations = new List<Rectangle>();

        private List<DraggableItemControl> corrCtrls = new List<DraggableItemControl>();

        /// <summary>
        /// Press points recorded by the matching mouse-down handlers; the move and up handlers
        /// offset the item by the distance from this point.
        /// </summary>
        private Point EditPrevLocation = new Point(-1, -1);
        private Point CorrPrevLocation = new Point(-1, -1);
        /// <summary>
        /// Where a correct-mode drag began, so c_CorrMouseUp can put the item back when it lands on
        /// no slot or is an answer.
        /// </summary>
        private Point originalLocation = new Point(-1, -1);

        public EditDragDropCtrl()
        {
            InitializeComponent();

            this.Paint += backgroundPanel_Paint;

            // The delete menu is built in code and attached to the control only while an item has
            // been right-clicked, see HideContextMenu.
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();

            this.rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            this.rightClickMenu.Size = new Size(153, 48);
            this.deleteItem.Size = new Size(152, 22);
            this.deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            this.deleteItem.Click += deleteTool_Click;
            this.rightClickMenu.MouseLeave += rightClickMenu_MouseLeave;
        }

        /// <summary>
        /// Builds the cache on the first paint after a reset, in any mode, but only draws it in
        /// correct mode. Building also refills userLocations from UserAnswers, so the slot
        /// rectangles and the drawn outlines come from the same data.
        /// </summary>
        private void backgroundPanel_Paint(Object sender, PaintEventArgs e)
        {
            if (_cacheImage == null)
            {
                Bitmap image = new Bitmap(Size.Width, Size.Height);
                Graphics g = Graphics.FromImage(image);

                try
                {
                    userLocations.Clear();
                    foreach (ItemLocation loc in _answer.UserAnswers)
                    {
                        Rectangle user = new Rectangle(loc.Location, loc.Size);
                        userLocations.Add(user);
                        // The outline is shrunk by one pixel on each side, but userLocations keeps
                        // the full rectangle used for drop hit tests.
                        user.Inflate(-1, -1);
                        DrawingUtils.DrawRectangle(examdata.Theme.DragDropUserCol, g, user);
                    }
                }
                finally
                {
                    if (g != null) g.Dispose();
                }

                _cacheImage = image;
            }
            if (_cacheImage != null && EditCorrect == true)
                e.Graphics.DrawImageUnscaled(_cacheImage, 0, 0);
        }

        /// <summary>
        /// Drops the cached bitmap so the next paint rebuilds it from the current user slots, and
        /// invalidates to make that paint happen.
        /// </summary>
        public void resetCacheImg()
        {
            if (_cacheImage != null)
                _cacheImage.Dispose();

            _cacheImage = null;
            this.Invalidate();
        }

        /// <summary>
        /// Ignores a null question or one whose answer detail is not a DragDrop, leaving the
        /// previously shown question in place.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value != null && value.answerDetail is DragDrop)
            {
                _question = value;
                _answer = (DragDrop)_question.answerDetail;
            }
        }

        /// <summary>
        /// Creates a fresh set of panels on each call and keeps references to three of them for
        /// deleteTool_Click. The array order is answers, locations, correct, story, then background
        /// image.
        /// </summary>
        SuperEditPanel[] examlib.UserControls.IEditMode.GetEditPanels()
        {
            editPanelLocations = new EditPanelDragDropLocations(_answer, this);
            editPanelAnswers = new EditPanelDragDropAnswers(_answer, this);
            editPanelStory = new EditPanelDragDropStory(_answer, this);

            editPanelCorrect = new EditPanelDragDropCorrect();
            editPanelCorrect.init(_answer, this);

            return new SuperEditPanel[]{
                editPanelAnswers,
                editPanelLocations,
                editPanelCorrect,
                editPanelStory,
                new EditPanelGenericBackImg(_answer,this)
            };
        }

        /// <summary>
        /// Change the edit panel used without clicking on the actual background picture.
        /// </summary>
        public override void showPanelForBackground()
        {
            ViewOnly(AnswerView.None);
        }

        /// <summary>
        /// change the edit panel used without clicking on the actual background picture.
        /// </summary>
        internal void ViewOnly(AnswerView val)
        {
            // Hiding the menu first means a right-clicked item pending deletion is forgotten when
            // the mode changes.
            HideContextMenu();
            EditCorrect = false;
            EditLocations = false;
            EditAnswers = false;
            EditFixed = false;

            // AnswerView.None matches no case, so every flag stays false and the rebuild shows the
            // background view.
            switch (val)
            {
                case AnswerView.Fixed:
                    EditFixed = true;
                    break;
                case AnswerView.Locations:
                    EditLocations = true;
                    break;
                case AnswerView.Answers:
                    EditAnswers = true;
                    break;
                case AnswerView.Correct:
                    EditCorrect = true;
                    break;
            }

            Display();
        }

        private void DragDropEdit_VisibleChanged(object sender, EventArgs e)
        {
            if (this.Visible)
            {
                // The handler is added each time the control becomes visible with a parent.
                if (this.Parent != null) this.Parent.SizeChanged += Parent_SizeChanged;

                Display();
            }
        }

        private void Parent_SizeChanged(object sender, EventArgs e)
        {
            // In correct mode the size is left alone; outside it the control snaps back to the
            // stored minimum size.
            if (EditCorrect == false)
                setSize();
        }

        private void setSize()
        {
            // The control is sized to exactly the model's minimum, so it can shrink as well as
            // grow.
            MinimumSize = _answer.MinSize;
            this.Size = MinimumSize;
        }

        /// <summary>
        /// Only grows _answer.MinSize so that it covers the right and bottom edge of every answer,
        /// user slot and storyboard item. For example, with a minimum of 200x150 and an item at
        /// (180,20) of size 50x30, the width becomes 230 and the height stays 150 because 20+30 is
        /// below it.
        /// </summary>
        public override void calcMinSize()
        {
            base.calcMinSize();

            List<ItemLocation> everything = new List<ItemLocation>(_answer.Answers);
            everything.AddRange(_answer.UserAnswers);
            everything.AddRange(_answer.Storyboard);

            foreach (ItemLocation loc in everything)
            {
                if (loc.Location.X + loc.Width > _answer.MinSize.Width)
                    _answer.MinSize = new Size(loc.Location.X + loc.Width, _answer.MinSize.Height);
                if (loc.Location.Y + loc.Height > _answer.MinSize.Height)
                    _answer.MinSize = new Size(_answer.MinSize.Width, loc.Location.Y + loc.Height);
            }
        }

        /// <summary>
        /// Rebuilds every child from the model for the current mode. Old handlers are detached, the
        /// children are recreated group by group with the handlers for that mode, the active group
        /// is raised, and the size and slot cache are refreshed. In correct mode MaxWidth and
        /// MaxHeight are raised to the furthest right and bottom edge of all items.
        /// </summary>
        protected override void DisplayControl()
        {
            if (_question != null)
            {
                // Handlers are detached before the old children are dropped so a disposed item can
                // no longer call back into this control.
                foreach (Control c in Controls)
                {
                    if (c is DraggableItemControl)
                    {
                        RemoveEditHandlers(c as DraggableItemControl);
                        RemoveCorrectHandlers(c as DraggableItemControl);
                    }
                }

                Control[] oldControls = new Control[Controls.Count];
                Controls.CopyTo(oldControls, 0);
                Controls.Clear();
                // Disposal is deferred while a handle exists because a rebuild can run inside an
                // old item's own mouse handler.
                if (IsHandleCreated)
                    BeginInvoke((MethodInvoker)delegate { foreach (Control old in oldControls) old.Dispose(); });
                else
                    foreach (Control old in oldControls) old.Dispose();

                // The group lists are emptied so they refer only to the children created below.
                answerCtrls.Clear();
                storyCtrls.Clear();
                UserCtrls.Clear();
                corrCtrls.Clear();
                userLocations.Clear();

                // The font comes from the model and is passed to every child built in this pass.
                Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

                foreach (ItemLocation loc in _answer.Storyboard)
                {
                    DraggableItemControl story = new DraggableItemControl(this._answer.massStore, loc, DraggableType.BACKGROUND, !EditCorrect, EditFixed, 1, this.Font);
                    Controls.Add(story);

                    // Storyboard items only get the move handlers in fixed mode.
                    if (EditFixed)
                        AddEditHandlers(story);

                    storyCtrls.Add(story);

                    if (EditCorrect)
                    {
                        if (MaxWidth < story.Right)
                            MaxWidth = story.Right;

                        if (MaxHeight < story.Bottom)
                            MaxHeight = story.Bottom;
                    }
                }

                foreach (ItemLocation loc in _answer.Answers)
                {
                    DraggableItemControl ans = new DraggableItemControl(this._answer.massStore, loc, DraggableType.ANSWER, !EditCorrect, EditAnswers || EditCorrect, 1, this.Font);
                    Controls.Add(ans);

                    // Answers are movable in answers mode and act as drag sources for new correct
                    // answers in correct mode.
                    if (EditAnswers)
                        AddEditHandlers(ans);
                    if (EditCorrect)
                        AddCorrectHandlers(ans);

                    answerCtrls.Add(ans);

                    if (EditCorrect)
                    {
                        if (MaxWidth < ans.Right)
                            MaxWidth = ans.Right;

                        if (MaxHeight < ans.Bottom)
                            MaxHeight = ans.Bottom;
                    }
                }

                // Correct-answer controls exist only in correct mode, and every one gets the
                // correct handlers so it can be moved to another slot or deleted.
                if (EditCorrect)
                {
                    foreach (ItemLocation loc in _answer.CorrectAnswers)
                    {
                        DraggableItemControl corr = new DraggableItemControl(this._answer.massStore, loc, DraggableType.CORRECT, EditCorrect, EditCorrect, 1, this.Font);
                        Controls.Add(corr);
                        if (MaxWidth < corr.Right)
                            MaxWidth = corr.Right;

                        if (MaxHeight < corr.Bottom)
                            MaxHeight = corr.Bottom;

                        AddCorrectHandlers(corr);
                        corrCtrls.Add(corr);
                    }
                }

                foreach (ItemLocation loc in _answer.UserAnswers)
                {
                    // Outside correct mode each user slot is its own control and is movable in
                    // locations mode. In correct mode it is kept only as a rectangle for hit tests
                    // and the painted outline.
                    if (EditCorrect == false)
                    {
                        DraggableItemControl user = new DraggableItemControl(this._answer.massStore, loc, DraggableType.USER, EditLocations, EditLocations, 1, this.Font);
                        Controls.Add(user);

                        if (EditLocations)
                            AddEditHandlers(user);

                        UserCtrls.Add(user);
                    }
                    else
                    {
                        userLocations.Add(new Rectangle(loc.Location, loc.Size));
                    }

                    if (EditCorrect)
                    {
                        if (MaxWidth < loc.Location.X + loc.Size.Width)
                            MaxWidth = loc.Location.X + loc.Size.Width;

                        if (MaxHeight < loc.Location.Y + loc.Size.Height)
                            MaxHeight = loc.Location.Y + loc.Size.Height;
                    }
                }

                // The edited group is raised above the others so its items can be grabbed where
                // they overlap. When no mode is set the list stays empty and nothing is raised.
                List<DraggableItemControl> ToBringFront = new List<DraggableItemControl>();

                // The list is taken by reference and is not a copy.
                if (EditFixed) ToBringFront = storyCtrls;
                else if (EditLocations) ToBringFront = UserCtrls;
                else if (EditAnswers) ToBringFront = answerCtrls;
                else if (EditCorrect) ToBringFront = corrCtrls;

                foreach (DraggableItemControl c in ToBringFront)
                    c.BringToFront();

                setSize();

                // Reset after the rebuild so the outline cache matches the slots that were just
                // read.
                if (EditCorrect == true)
                    resetCacheImg();

                OnLayoutAnswerControl(new Object(), new EventArgs());
            }
        }

        /// <summary>
        /// Move, press and release handlers for items edited by position in the fixed, locations
        /// and answers modes.
        /// </summary>
        private void AddEditHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove += c_EditMouseMove;
            c.ItemMouseDown += c_EditMouseDown;
            c.ItemMouseUp += c_EditMouseUp;
        }

        private void RemoveEditHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove -= c_EditMouseMove;
            c.ItemMouseDown -= c_EditMouseDown;
            c.ItemMouseUp -= c_EditMouseUp;
        }

        /// <summary>
        /// While dragging, the new position is the current position plus the distance between the
        /// mouse point and the press point saved by c_EditMouseDown. It is then snapped, validated
        /// and applied. The model location is not changed until c_EditMouseUp.
        /// </summary>
        private void c_EditMouseMove(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null && ctrl.Dragging)
            {
                Log.LogMessage("exam.client.editDDstoryAns", LogLevel.DEBUG, "dragging item start loc - drag={0} e={1} prev={2}", ctrl.Location, e.Location, EditPrevLocation);
                Point p = ctrl.Location;
                p.Offset(e.Location.X - EditPrevLocation.X, e.Location.Y - EditPrevLocation.Y);

                //snapping
                // It doesn't make sense to snap when alt key down because then it goes all fuzzy.
                if ((ModifierKeys & Keys.Alt) == 0)
                {
                    // Correct-answer controls are not snap targets, only story, user and answer
                    // controls.
                    List<DraggableItemControl> AllChildren = new List<DraggableItemControl>();
                    AllChildren.AddRange(storyCtrls);
                    AllChildren.AddRange(UserCtrls);
                    AllChildren.AddRange(answerCtrls);

                    // Each edge pair within the allowance, strictly, snaps, and later checks and
                    // later controls override earlier ones. For example, with an allowance of 5,
                    // p.X of 98 near an item at X 100 falls inside 95 to 105 and becomes 100,
                    // while 95 exactly would not snap.
                    foreach (DraggableItemControl c in AllChildren)
                    {
                        if (ctrl != c)
                        {
                            int PlusMinus = examdata.StaticValues.snapToGridAllowance;
                            if (p.X > c.Location.X - PlusMinus && p.X < c.Location.X + PlusMinus)
                                p.X = c.Location.X;
                            if (p.Y > c.Location.Y - PlusMinus && p.Y < c.Location.Y + PlusMinus)
                                p.Y = c.Location.Y;
                            if (p.X > c.Location.X + c.Size.Width - PlusMinus && p.X < c.Location.X + c.Size.Width + PlusMinus)
                                p.X = c.Location.X + c.Size.Width;

                            if (p.Y > c.Location.Y + c.Size.Height - PlusMinus && p.Y < c.Location.Y + c.Size.Height + PlusMinus)
                                p.Y = c.Location.Y + c.Size.Height;

                            // These checks align the dragged item's right or bottom edge, so the
                            // item's own width or height is subtracted from the target edge.
                            if (p.X + ctrl.Size.Width > c.Location.X - PlusMinus && p.X + ctrl.Size.Width < c.Location.X + PlusMinus)
                                p.X = c.Location.X - ctrl.Size.Width;

                            if (p.Y + ctrl.Size.Height > c.Location.Y - PlusMinus && p.Y + ctrl.Size.Height < c.Location.Y + PlusMinus)
                                p.Y = c.Location.Y - ctrl.Size.Height;

                            if (p.X + ctrl.Size.Width > c.Location.X + c.Size.Width - PlusMinus && p.X + ctrl.Size.Width < c.Location.X + c.Size.Width + PlusMinus)
                                p.X = c.Location.X + c.Size.Width - ctrl.Size.Width;

                            if (p.Y + ctrl.Size.Height > c.Location.Y + c.Size.Height - PlusMinus && p.Y + ctrl.Size.Height < c.Location.Y + c.Size.Height + PlusMinus)
                                p.Y = c.Location.Y + c.Size.Height - ctrl.Size.Height;
                        }
                    }
                }

                p = DrawingUtils.ValidateLocation(p, ctrl);
                ctrl.Location = p;
                ctrl.BringToFront();
                Log.LogMessage("exam.client.editDDstoryAns", LogLevel.DEBUG, "dragging item end loc={0} val={1}", ctrl.Location, ctrl.Value.Location);
            }
        }

        /// <summary>
        /// Records the press point for the move handler and turns AutoSize on for the length of the
        /// drag; c_EditMouseUp turns it back off.
        /// </summary>
        private void c_EditMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null && ctrl.Dragging)
            {
                this.AutoSize = true;
                EditPrevLocation = e.Location;
            }
        }

        private void c_EditMouseUp(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null)
            {
                // A right click tags the delete item with the clicked item's model location and
                // opens the menu up and to the left of the cursor, so the pointer starts inside it
                // and leaving it hides it.
                if (e.Button == MouseButtons.Right)
                {
                    this.ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = ctrl.Value;
                    rightClickMenu.Show();
                    Point pt = MousePosition;
                    Point p2 = new Point(pt.X, MousePosition.Y);
                    p2.Offset(-10, -10);

                    rightClickMenu.Location = p2;
                }
                else if (ctrl.Dragging && e.Button == MouseButtons.Left)
                {
                    this.AutoSize = false;

                    Log.LogMessage("exam.client.editDDstoryAns", LogLevel.DEBUG, "finish dragging item stloc={0} - {1}", ctrl.Location, e.Location);

                    // Collects the model locations that the dropped item must not overlap.
                    ItemLocation il = ctrl.Value;
                    if (il != null)
                    {
                        List<ItemLocation> itemLocs = new List<ItemLocation>(_answer.Answers);
                        itemLocs.AddRange(_answer.UserAnswers);
                        // When a user slot is moved, correct answers sitting at its old location
                        // are left out, because they are moved along with the slot below and must
                        // not block it.
                        foreach (ItemLocation corrLoc in _answer.CorrectAnswers)
                            if (ctrl.itemType != DraggableType.USER || corrLoc.Location != il.Location)
                                itemLocs.Add(corrLoc);
                        itemLocs.AddRange(_answer.Storyboard);

                        // Holding Alt allows overlap; otherwise an overlapping drop is undone by a
                        // full redisplay from the unchanged model.
                        if ((ModifierKeys & Keys.Alt) == 0 && DrawingUtils.CheckForAnyIntersection(ctrl.Bounds, ctrl.Value, itemLocs))
                            Display(); //this will reset all the items to their original positions
                        else
                        {
                            itemLocs.Clear();

                            //if user location is moved then update any correct answers to be at the same location (if they intersect)
                            if (ctrl.itemType == DraggableType.USER)
                            {
                                for (int i = 0; i < _answer.CorrectAnswers.Count; i++)
                                {
                                    if (_answer.CorrectAnswers[i].Location == il.Location)
                                    {
                                        _answer.CorrectAnswers[i].Location = ctrl.Location;
                                        break;
                                    }
                                }
                            }

                            // Commits the new position, grows the minimum size to cover it, and
                            // stores the model.
                            il.Location = ctrl.Location;
                            calcMinSize();
                            MinimumSize = _answer.MinSize;
                            _answer.updateMeInStore();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Handlers used in correct mode on answers, which act as sources, and on correct-answer
        /// controls, which can be moved.
        /// </summary>
        private void AddCorrectHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove += c_CorrMouseMove;
            c.ItemMouseDown += c_CorrMouseDown;
            c.ItemMouseUp += c_CorrMouseUp;
        }

        private void RemoveCorrectHandlers(DraggableItemControl c)
        {
            c.ItemMouseMove -= c_CorrMouseMove;
            c.ItemMouseDown -= c_CorrMouseDown;
            c.ItemMouseUp -= c_CorrMouseUp;
        }

        /// <summary>
        /// Same offset-from-press-point movement as c_EditMouseMove, but with the left button only
        /// and without snapping.
        /// </summary>
        private void c_CorrMouseMove(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null && ctrl.Dragging && e.Button == MouseButtons.Left)
            {
                Log.LogMessage("exam.client.editDDstorycorr", LogLevel.DEBUG, "dragging item start loc={0} - {1}", ctrl.Location, e.Location);
                Point p = ctrl.Location;
                p.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);

                ctrl.Location = DrawingUtils.ValidateLocation(p, ctrl);
                ctrl.BringToFront();
                Log.LogMessage("exam.client.editDDstorycorr", LogLevel.DEBUG, "dragging item end loc={0}", ctrl.Location);
            }
        }

        private void c_CorrMouseDown(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null && ctrl.Dragging && e.Button == MouseButtons.Left)
            {
                // A placeholder is made and the starting position saved; c_CorrMouseUp closes the
                // placeholder and may return the item there.
                ctrl.GeneratePlaceholder();
                CorrPrevLocation = e.Location;
                originalLocation = ctrl.Location;
            }
        }

        private void c_CorrMouseUp(object sender, MouseEventArgs e)
        {
            DraggableItemControl ctrl = sender as DraggableItemControl;
            if (ctrl != null)
            {
                // Only correct-answer controls offer the delete menu; right-clicking an answer in
                // this mode does nothing.
                if (e.Button == MouseButtons.Right && ctrl.itemType == DraggableType.CORRECT)
                {
                    this.ContextMenuStrip = rightClickMenu;
                    deleteItem.Tag = ctrl.Value;
                    rightClickMenu.Show();
                    Point pt = MousePosition;
                    Point p2 = new Point(pt.X, MousePosition.Y);
                    p2.Offset(-10, -10);

                    rightClickMenu.Location = p2;
                }
                else if (ctrl.Dragging && e.Button == MouseButtons.Left)
                {
                    Point p = ctrl.Location;
                    p.Offset(e.Location.X - CorrPrevLocation.X, e.Location.Y - CorrPrevLocation.Y);
                    ctrl.Location = DrawingUtils.ValidateLocation(p, ctrl);

                    //make sure we aren't just moving it around locally in place
                    bool placed = false;
                    // Only the first user slot that the dropped item overlaps is handled, since
                    // placed is always true by the end of that slot's pass.
                    foreach (Rectangle userLoc in userLocations)
                    {
                        if (userLoc.IntersectsWith(ctrl.Bounds))
                        {
                            // A correct answer moved off the exact position of the slot it
                            // overlaps loses its old entry here, and a new entry is made below if
                            // the slot has no matching one.
                            foreach (DraggableItemControl corrCtrl in corrCtrls)
                            {
                                if (corrCtrl == ctrl)
                                {
                                    if (corrCtrl.Location != userLoc.Location)
                                    {
                                        removeCorrectAns(corrCtrl);
                                    }
                                    break;
                                }
                            }

                            // Checks the other correct answers already on this slot. The first one
                            // matching the dropped item counts as the placement, and any others,
                            // including further duplicates, are removed. The index is not advanced
                            // after a removal because the list has shifted down.
                            int i = 0;
                            int Count = corrCtrls.Count;
                            while (i < Count)
                            {
                                if (corrCtrls[i] != ctrl && corrCtrls[i].Location == userLoc.Location)
                                {
                                    if (placed == false && corrCtrls[i].itemMatches(ctrl.Value))
                                        placed = true;
                                    else
                                    {
                                        removeCorrectAns(corrCtrls[i]);
                                        Count = corrCtrls.Count;
                                        continue;
                                    }

                                }
                                i++;
                            }

                            // No matching entry was on the slot, so a new correct answer is made
                            // at the slot's rectangle.
                            if (placed == false)
                            {
                                //new correct answer found:
                                generateCorrectAns(ctrl, userLoc);
                                placed = true;
                            }

                            if (placed)
                                break;
                        }
                    }

                    ctrl.closePlaceholder();
                    // Answers always go back to where they started, because dropping one only
                    // copies it into a slot. Any item dropped on no slot also goes back.
                    if (placed == false || ctrl.itemType == DraggableType.ANSWER)
                        ctrl.Location = originalLocation;
                }
            }
        }

        /// <summary>
        /// Removes the entry from the model, the list and the child controls.
        /// </summary>
        private void removeCorrectAns(DraggableItemControl corr)
        {
            _answer.removeCorrectAnswer(corr.Value);
            corrCtrls.Remove(corr);
            this.Controls.Remove(corr);
        }

        /// <summary>
        /// Builds a correct entry with the slot's position and size and the dragged item's text and
        /// image. For example, a slot at (40,60) of size 100x30 and an answer with text "A" give a
        /// correct item at (40,60), 100x30, text "A". The question is then stored and redisplayed.
        /// </summary>
        private void generateCorrectAns(DraggableItemControl sender, Rectangle user)
        {
            ItemLocation il = new ItemLocation(_answer.massStore, new Point(user.Location.X, user.Location.Y),
                new Size(user.Size.Width, user.Size.Height), sender.Value.Text, sender.Value.ImageID);

            DraggableItemControl corr = new DraggableItemControl(this._answer.massStore, il, DraggableType.CORRECT, true, true, 1, this.Font);
            _answer.addCorrectAnswer(il);
            corrCtrls.Add(corr);
            Controls.Add(corr);

            ItemUpdate();
            Invalidate();
        }

        /// <summary>
        /// Stores the whole question and rebuilds the children from the updated model.
        /// </summary>
        private void ItemUpdate()
        {
            _question.updateMeInStore();
            Display();
        }

        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            HideContextMenu();
        }

        /// <summary>
        /// Detaches the menu and clears the tag, so a later click on the delete item with no tag
        /// does nothing.
        /// </summary>
        private void HideContextMenu()
        {
            this.ContextMenuStrip = null;
            deleteItem.Tag = null;
            rightClickMenu.Hide();
        }

        /// <summary>
        /// Deletes the tagged item in the way the current mode needs: directly from the model in
        /// correct mode, or through the panel for that mode otherwise. It then stores and
        /// redisplays.
        /// </summary>
        private void deleteTool_Click(object sender, EventArgs e)
        {
            if (deleteItem.Tag is ItemLocation)
            {
                if (EditCorrect)
                    _answer.removeCorrectAnswer((ItemLocation)deleteItem.Tag);
                else if (EditLocations)
                    editPanelLocations.removeLocationItem((ItemLocation)deleteItem.Tag);
                else if (EditFixed)
                    editPanelStory.removeStoryItem((ItemLocation)deleteItem.Tag);
                else if (EditAnswers)
                    editPanelAnswers.removeAnswerItem((ItemLocation)deleteItem.Tag);

                ItemUpdate();
            }
        }

        /// <summary>
        /// Disposes the components container when one exists, then hands over to the base control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Sets up a fixed 150x150 control without auto scaling and hooks VisibleChanged, which
        /// wires parent resizing and the first display.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();

            this.AutoScaleMode = AutoScaleMode.None;
            this.AutoSize = false;
            this.Location = new Point(3, 3);
            this.Name = "EditDragDropCtrl";
            this.Size = new Size(150, 150);
            this.VisibleChanged += DragDropEdit_VisibleChanged;
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
