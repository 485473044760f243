/*
 * Shows a hotspot question as a background image with polygon answer areas, and lets the user
 * click areas to select them or, in invisible mode, place marker points whose enclosing areas
 * become the answer. HotSpotCtrl shrinks the image to fit the parent's answer area and stores the
 * factor in displayScale. Paint multiplies polygon vertices by that factor, and clicks are divided
 * by it, so hit tests run in the stored, unscaled coordinates. EditHotSpotCtrl is the authoring
 * variant: it always draws at scale 1, collects clicked points into a new polygon between
 * StartShape and EndShape, and toggles correct answers while selectCorrectAnswers is on. MyPanel
 * is the docked drawing surface that receives the paint and click events.
 */
using ClientExam;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using utils;
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using ExamDataCollection = examdata.ExamDataCollection;
using StaticValues = examdata.StaticValues;

namespace examlib.UserControls.HotSpotUI
{
    /// <summary>
    /// Answer control for a HotSpot answer; the background panel fills the control and does all
    /// drawing and click handling.
    /// </summary>
    public class HotSpotCtrl : CustomUserControl
    {
#pragma warning disable 1591
        /// <summary>
        /// Set by setQuestionToDisplay, and most methods here read it without a null check, so a
        /// HotSpot question must be shown before painting or clicking.
        /// </summary>
        protected HotSpot _answer;
        ContextMenuStrip rightClickMenu;
        ToolStripMenuItem deleteItem;
        private System.ComponentModel.IContainer components;
        protected MyPanel backPanel;
#pragma warning restore 1591
        /// <summary>
        /// Marker chosen by a right click for deletion; Point.Empty means none is highlighted.
        /// </summary>
        Point highlightPoint = Point.Empty;
        /// <summary>
        /// constructor
        /// </summary>
        public HotSpotCtrl()
        {
            InitializeComponent();
            DoubleBuffered = true;

            // handle has to be created before any Invoke takes place
            var handle = this.Handle;
            // A virtual call made from the constructor, so a derived override runs here; in C#
            // derived field initializers have already run, so the override can use them.
            AddPaintHandler();
        }

        /// <summary>
        /// returns the clue to display to the user
        /// </summary>
        /// <returns>'How to' message to be shown in infopannel</returns>
        internal override string HowToStr() { return ClientShell.getLanguagePhrase("Click to mark your answer"); }

        /// <summary>
        /// Scroll events are deliberately ignored; the control is sized to its content instead of
        /// scrolling.
        /// </summary>
        internal override void OnScroll(object sender, ScrollEventArgs e) { }

        /// <summary>
        /// Clamps p so that sender stays inside its parent, left/top first and then right/bottom;
        /// with a parent 100 wide and sender 30 wide, X = 80 becomes 70. If sender is wider than
        /// its parent the second check wins and X goes negative.
        /// </summary>
        private Point ValidateLocation(Point p, Control sender)
        {
            Control con;
            con = sender.Parent;
            if (p.X < 0)
                p.X = 0;
            if (p.Y < 0)
                p.Y = 0;
            if (p.X + sender.Width > con.Width)
                p.X = con.Width - sender.Width;
            if (p.Y + sender.Height > con.Height)
                p.Y = con.Height - sender.Height;
            return p;
        }

        /// <summary>
        /// calcminSize
        /// </summary>
        public override void calcMinSize()
        {
            // Result is the larger of the background image size and the furthest polygon vertex,
            // in unscaled coordinates; it is stored in MinSize for DisplayControl.
            Size tmp = new Size(0, 0);
            // uint.MaxValue as the image ID marks an answer without a background image.
            if (_answer.getBackgroundImageID() != uint.MaxValue) {
                Size bSize = _answer.getBackgroundImage().Size;
                if (bSize.Width > tmp.Width) tmp.Width = bSize.Width;
                if (bSize.Height > tmp.Height) tmp.Height = bSize.Height;
            }
            for (int i = 0; i < _answer.AnswerCount; i++) {
                ItemArea itArea = _answer.getAnswer(i);
                float maxw = 0;
                float maxh = 0;
                if (itArea.selectArea != null) {
                    foreach (PointF p in itArea.selectArea) {
                        if (maxw < p.X) maxw = p.X;
                        if (maxh < p.Y) maxh = p.Y;
                    }
                }

                // Truncates and adds one so the vertex itself fits: a vertex at X 120.4 gives
                // width 121.
                if (maxw > tmp.Width) tmp.Width = (int)maxw + 1;
                if (maxh > tmp.Height) tmp.Height = (int)maxh + 1;
            }
            _answer.MinSize = tmp;
        }

        /// <summary>
        /// Add paint handler
        /// </summary>
        protected virtual void AddPaintHandler()
        {
            this.backPanel.Paint += new PaintEventHandler(this.backgroundPanel_Paint);
        }

        /// <summary>
        /// A question whose answerDetail is not a HotSpot is ignored, leaving the previous question
        /// and answer in place.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value.answerDetail is HotSpot) {
                _question = value;
                _answer = (HotSpot)_question.answerDetail;

                UpdateLayout();
                Display();
            }
        }

        /// <summary>
        /// This is one of the methods that actually puts the control on the screen.
        /// It is activated by _ParentCtrl when all controls have been created.
        /// </summary>
        protected override void UpdateLayoutControl()
        {
            Question q = this.QuestionToDisplay;
        }

        /// <summary>
        /// in addition to base.Display(), this method displays the control on the screen.
        /// Can be overridden in deriving controls to store control specific values before doing
        /// the actual display work.
        /// </summary>
        protected override void DisplayControl()
        {
            // The image is moved from the control to the panel and cleared on the control so it is
            // painted once, at the top-left corner without stretching, which keeps it aligned with
            // the polygon coordinates.
            backPanel.BackgroundImage = this.BackgroundImage;

            this.BackgroundImage = null;
            backPanel.BackgroundImageLayout = ImageLayout.None;
            Size max = _answer.MinSize;
            if (backPanel.BackgroundImage != null)
                max = backPanel.BackgroundImage.Size;

            double dispSc = 1.0;
            // Scales down only, and only when the answer area is smaller in some dimension; the
            // smaller ratio keeps the aspect. For max 800x600 and area 400x450: wsc 0.5, hsc 0.75,
            // so dispSc 0.5 and max becomes 400x300.
            if (parentCtrl != null && (parentCtrl.WidthAnswer < max.Width || parentCtrl.HeightAnswer < max.Height)) {
                double wsc = parentCtrl.WidthAnswer / (double)max.Width;
                double hsc = parentCtrl.HeightAnswer / (double)max.Height;
                if (wsc < hsc) dispSc = wsc;
                else dispSc = hsc;
                max = new Size((int)(max.Width * dispSc), (int)(max.Height * dispSc));

                if (backPanel.BackgroundImage != null) {
                    backPanel.BackgroundImage = DrawingUtils.resizeImage(backPanel.BackgroundImage, max);
                }

            }

            // Paint and click both depend on this value; it stays 1.0 when the content already
            // fits.
            displayScale = dispSc;
            MinimumSize = max;
            Size = MinimumSize;

            BackColor = _answer.BackColor;

            backPanel.BackColor = this.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            backPanel.Font = this.Font;

            // Build right click menu
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] {deleteItem});
            rightClickMenu.Size = new Size(153, 48);
            // deleteItem
            deleteItem.Size = new Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += new EventHandler(deleteItem_Click);
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);

            OnLayoutAnswerControl(new object(), EventArgs.Empty);

            backPanel.Invalidate();
        }

        /// <summary>
        /// This method is called when the control is being shutdown. 
        /// It unsubscribes for all events that the control may have subscribed to.
        /// </summary> 
        protected override void ControlShutDown()
        {}

        /// <summary>
        /// DisableOrEnableControl
        /// </summary>
        /// <param name="lockDisplay">lock it or not</param>
        internal override void lockDisplayforMarking(bool lockDisplay) {this.Enabled = !lockDisplay;}

        /// <summary>
        /// For each area, vertices are scaled, then filled or outlined by mode, with nothing drawn
        /// for invisible mode. Selected areas then get a 4 px solid outline overlaid by a dashed
        /// one. In invisible mode this happens only while the control is disabled, so the selected
        /// regions are revealed only when locked for marking.
        /// </summary>
        public void backgroundPanel_Paint(Object sender, PaintEventArgs e)
        {
            try {
                for (int i = 0; i < _answer.AnswerCount; i++) {
                    ItemArea itArea = _answer.getAnswer(i);
                    if (itArea != null && itArea.selectArea != null && itArea.selectArea.Length > 0) {
                        PointF[] scaledPoints = new PointF[itArea.selectArea.Length];
                        for (int j = 0; j < itArea.selectArea.Length; j++) {
                            scaledPoints[j] = new PointF(itArea.selectArea[j].X * (float)displayScale, itArea.selectArea[j].Y * (float)displayScale);
                        }
                        switch (_answer.hotSpotMode) {
                            case HotspotDrawMode.HDM_FILL:
                                using (Brush brs = new SolidBrush(examdata.Theme.DragDropUserCol)) {
                                    e.Graphics.FillPolygon(brs, scaledPoints);
                                }
                                break;
                            case HotspotDrawMode.HDM_OUTLINE:
                                using (Pen p = new Pen(Theme.DragDropUserCol)) {
                                    e.Graphics.DrawPolygon(p, scaledPoints);
                                }
                                break;
                        }

                        if (!this.Enabled || _answer.hotSpotMode != HotspotDrawMode.HDM_INVISIBLE) {
                            bool userAnswer = _answer.UserAnswersContains(i);
                            if (userAnswer) {

                                using (Pen p = new Pen(Theme.HotSpotCorrectCol1, 4)) {
                                    e.Graphics.DrawPolygon(p, scaledPoints);
                                }

                                using (Pen p = new Pen(Theme.HotSpotCorrectCol2, 4)) {
                                    p.DashPattern = new float[] {4, 3};
                                    e.Graphics.DrawPolygon(p, scaledPoints);
                                }
                            }
                        }
                    }
                }

                // In invisible mode each marker is drawn as a 20 px X centred on its scaled point:
                // the left half in one colour and the right half in another.
                if (_answer.hotSpotMode == HotspotDrawMode.HDM_INVISIBLE) {
                    if (_answer.hasSelectedPoints()) {
                        for (int i = 0; i < _answer.getSelectedPointCount(); ++i) {
                            Point p = _answer.getSelectedPoint(i);
                            float x = p.X * (float)displayScale;
                            float y = p.Y * (float)displayScale;
                            using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotCorrectCol1), 2)) {
                                e.Graphics.DrawPolygon(pen, new PointF[]{new PointF(x, y),
                                                                    new PointF(x - 10, y + 10), new PointF(x, y), new PointF(x - 10, y - 10)});
                            }
                            using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotCorrectCross2), 2)) {
                                e.Graphics.DrawPolygon(pen, new PointF[]{new PointF(x, y),
                                                                    new PointF(x + 10, y - 10), new PointF(x, y), new PointF(x + 10, y + 10)});

                            }
                        }

                        //-----selected pt
                        if (!highlightPoint.IsEmpty) {
                            float x = highlightPoint.X * (float)displayScale;
                            float y = highlightPoint.Y * (float)displayScale;
                            using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotHighLightCol), 2)) {
                                e.Graphics.DrawPolygon(pen, new PointF[]{new PointF(x, y),
                                                                    new PointF(x - 10, y + 10), new PointF(x, y), new PointF(x - 10, y - 10)});
                            }
                        }
                    }
                }
            }
            catch (Exception ex) {
                // Errors are logged, and the exception text is painted in red at the top-left
                // instead of the answer.
                utils.Log.LogMessage("exam.client.hotspotcontrol", LogLevel.ERROR, "exception in backgroundpanel_paint error={0}", ex);
                e.Graphics.DrawString(ex.ToString(), Font, Brushes.Red, new PointF(0, 0));
            }

        }

        /// <summary>
        /// Handles clicks on the panel; the derived edit control overrides this with its own click
        /// logic.
        /// </summary>
        protected virtual void backgroundPanel_Click(Object sender, MouseEventArgs e)
        {
            if (LockedNoMoreAnswers)
                return;
            // The click is converted to unscaled answer coordinates; at scale 0.5 a click at (100,
            // 40) becomes (200, 80).
            PointF p = (PointF)this.PointToClient(MousePosition);
            p = new PointF(p.X / (float)displayScale, p.Y / (float)displayScale);

            bool addRegion = true;
            // In invisible mode a left click adds a marker and then selects the area under it. A
            // right click only looks for a marker to delete and never changes the area selection.
            if (_answer.hotSpotMode == HotspotDrawMode.HDM_INVISIBLE) {
                Point pclick = Point.Round(p);
                addRegion = false;
                if (e.Button == MouseButtons.Left) {
                    // select the point
                    if ((_answer.MaxToSelect == 0 && _answer.getSelectedPointCount() < 70)
                        || (_answer.getSelectedPointCount() < _answer.MaxToSelect)) {
                        _answer.addSelectedPoint(pclick);
                        addRegion = true;
                    }
                }
                else if (e.Button == MouseButtons.Right) {
                    // check the clicked point
                    Rectangle r = new Rectangle(pclick, new Size(20, 20));
                    // Centres a 20x20 search box on the click, so markers up to 10 px away in each
                    // axis are found.
                    r.Offset(-10, -10);

                    for (int i = 0; i < _answer.getSelectedPointCount(); ++i) {
                        Point po = _answer.getSelectedPoint(i);
                        if (r.Contains(po)) {
                            // The loop does not stop at a match, so with several markers in the
                            // box the last one is highlighted.
                            highlightPoint = po;

                            ContextMenuStrip = rightClickMenu;
                            rightClickMenu.Show();
                            Point pos = MousePosition;
                            pos = new Point(pos.X, MousePosition.Y);
                            pos.Offset(-5, -5);
                            // The menu is placed 5 px up and left of the cursor, so the cursor
                            // starts over it; moving off it fires MouseLeave and closes it.
                            rightClickMenu.Location = pos;
                        }
                    }
                }
            }

            utils.Log.LogMessage("exam.client.hotspot", LogLevel.DEBUG, "MouseClick Location={0}", p.ToString());
            // In invisible mode this runs only when a marker point was added. A region can be added
            // but never removed here, so one click always leaves it selected.
            if (addRegion)
                populateAnswers(p);
            backPanel.Invalidate();
        }

        /// <summary>
        /// Toggles every area whose polygon contains mousePos, which is in unscaled coordinates.
        /// Correct answers are tried first, so when MaxToSelect limits a click in overlapping
        /// areas, correct ones take the slots first. For example, with MaxToSelect 1 and correct
        /// area 2 overlapping area 0, area 2 is added and area 0 is rejected.
        /// </summary>
        private void populateAnswers(PointF mousePos)
        {
            // sort by correct first
            List<int> order = new List<int>(_answer.AnswerCount);
            int i;
            for (i = 0; i < _answer.correctCount; i++)
                order.Add(_answer.getCorrectAnswer(i));

            for (i = 0; i < _answer.AnswerCount; i++)
                if (!order.Contains(i)) order.Add(i);

            foreach (int j in order) {
                ItemArea ia = _answer.getAnswer(j);
                if (ia == null)
                    continue;
                Log.LogMessage("exam.client.hotspot", LogLevel.DEBUG, "IA bounds={0}", ia.selectArea);
                using (GraphicsPath gp = new GraphicsPath()) {
                    if (ia.selectArea != null && ia.selectArea.Length > 0) {
                        // The polygon is used unscaled because mousePos has already been divided
                        // by displayScale.
                        gp.AddPolygon(ia.selectArea);

                        using (Region Reg = new Region(gp)) {

                            if (Reg.IsVisible(mousePos)) {
                                if (_answer.UserAnswersContains(j)) {
                                    // In invisible mode a selected area stays selected; it is only
                                    // cleared by deleting markers.
                                    if (_answer.hotSpotMode != HotspotDrawMode.HDM_INVISIBLE) {
                                        _answer.removeUserAnswer(j);
                                    }
                                }
                                else if (_answer.MaxToSelect == 0 || _answer.UserCount < _answer.MaxToSelect) {
                                    _answer.addUserAnswer(j);
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Detaches and hides the menu, clears the highlight and repaints so the highlight colour
        /// disappears.
        /// </summary>
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            ContextMenuStrip = null;
            rightClickMenu.Hide();
            highlightPoint = Point.Empty;
            backPanel.Invalidate();
        }

        /// <summary>
        /// Removes the highlighted marker and then rebuilds the selection by replaying every
        /// remaining marker. An area stays selected only if another marker still lies inside it.
        /// Replay adds only, because populateAnswers never removes in invisible mode.
        /// </summary>
        private void deleteItem_Click(object sender, EventArgs e)
        {
            if (!highlightPoint.IsEmpty) {
                _answer.removeSelectedPoint(highlightPoint);
                _answer.ClearUserAnswers();
                for (int i = 0; i < _answer.getSelectedPointCount(); ++i) {
                    populateAnswers((PointF)_answer.getSelectedPoint(i));
                }

                // Closes the menu through the same path as leaving it, clearing highlightPoint.
                rightClickMenu_MouseLeave(new object(), EventArgs.Empty);

            }
        }

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only the designer container is disposed here; the menu built in DisplayControl is
            // not added to it.
            if (disposing ) {
                if (components != null) components.Dispose();
            }
            base.Dispose( disposing );
        }



        #region Component Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.backPanel = new examlib.UserControls.HotSpotUI.MyPanel();
            this.SuspendLayout();
            // 
            // backPanel
            // 
            this.backPanel.Dock = DockStyle.Fill;
            this.backPanel.MouseClick += new System.Windows.Forms.MouseEventHandler(this.backgroundPanel_Click);
            // 
            // HotSpotCtrl
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.backPanel);
            
            this.Name = "HotSpotCtrl";
            this.Size = new System.Drawing.Size(481, 411);
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
    }

    /// <summary>
    /// Authoring version of the hotspot control: it fills its parent and does not scale, so stored
    /// polygon coordinates equal control pixels.
    /// </summary>
    public class EditHotSpotCtrl : HotSpotCtrl, IEditMode
    {
        /// <summary>
        /// Set once the parent's SizeChanged has been subscribed, so DisplayControl does not
        /// subscribe twice.
        /// </summary>
        bool parentsizechangedHandlerAdded = false;
        /// <summary>
        /// The parent currently subscribed to, so the handler can be moved when the control is
        /// re-parented.
        /// </summary>
        private Control _sizeChangedParent;
        #region event handers

        #region form events
        /// <summary>
        /// Keeps a 16 px margin: a 500x400 parent client area gives 484x384.
        /// </summary>
        private void Parent_SizeChanged(object sender, EventArgs e)
        {
            if (Parent == null)
                return;
            Size = new Size(Parent.ClientRectangle.Width - 16, Parent.ClientRectangle.Height - 16);
        }

        /// <summary>
        /// Moves the subscription only if one already exists; before the first DisplayControl
        /// nothing is subscribed. If the new parent is null the flag is cleared, so a later
        /// DisplayControl subscribes again.
        /// </summary>
        protected override void OnParentChanged(EventArgs e)
        {
            if (_sizeChangedParent != null && _sizeChangedParent != Parent) {
                _sizeChangedParent.SizeChanged -= Parent_SizeChanged;
                _sizeChangedParent = Parent;
                if (_sizeChangedParent != null)
                    _sizeChangedParent.SizeChanged += Parent_SizeChanged;
                parentsizechangedHandlerAdded = _sizeChangedParent != null;
            }
            base.OnParentChanged(e);
        }
        #endregion
        #endregion
        /// <summary>
        /// constructor
        /// </summary>
        public EditHotSpotCtrl()
        {
        }

        #region public methods
        /// <summary>
        /// Redisplays so a newly set background image is moved onto the panel.
        /// </summary>
        public override void showPanelForBackground()
        {
            Display();

        }
        #endregion

        #region protected methods
        /// <summary>
        /// Unlike the base version there is no scaling, and no right-click menu is built; the size
        /// follows the parent's client area, or StaticValues.minSize when there is no parent.
        /// </summary>
        protected override void DisplayControl()
        {

            Size max = _answer.MinSize;
            // Scale 1 keeps drawn polygons, clicked points and stored shapes all in the same
            // coordinates.
            displayScale = 1.0;
            MinimumSize = max;
            Size = MinimumSize;

            BackColor = _answer.BackColor;

            backPanel.BackColor = this.BackColor;
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            backPanel.Font = this.Font;

            backPanel.Invalidate();

            backPanel.BackgroundImage = this.BackgroundImage;

            this.BackgroundImage = null;
            backPanel.BackgroundImageLayout = ImageLayout.None;
            if (this.Parent != null) {
                this.Size = new Size(this.Parent.ClientRectangle.Width - 16, this.Parent.ClientRectangle.Height - 16);
                if (!parentsizechangedHandlerAdded) {
                    this.Parent.SizeChanged += new EventHandler(Parent_SizeChanged);
                    _sizeChangedParent = this.Parent;
                    parentsizechangedHandlerAdded = true;
                }
            }
            else {
                if (Width < StaticValues.minSize.Width) this.Size = new Size(StaticValues.minSize.Width, Height);
                if (Height < StaticValues.minSize.Height) this.Size = new Size(Width, StaticValues.minSize.Height);

            }
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        // draw it without the grey frame
        private void backgroundPanel_Paint(Object sender, PaintEventArgs e)
        {
            // Draws a 1 px black frame on the control's own bounds.
            using (Pen p = new Pen(Color.Black)) {
                e.Graphics.DrawRectangle(p, new Rectangle(0, 0, Width - 1, Height - 1));
            }
            for (int i = 0; i < _answer.AnswerCount; i++) {
                ItemArea itArea = _answer.getAnswer(i);
                // Areas with a transparent DrawColor are skipped, and invisible-mode areas are
                // outlined so the author can still see them.
                if (itArea.selectArea != null && itArea.selectArea.Length > 0 && itArea.DrawColor != Color.Transparent) {
                    switch (_answer.hotSpotMode) {
                        case HotspotDrawMode.HDM_FILL:
                            using (Brush brs = new SolidBrush(itArea.DrawColor)) {
                                e.Graphics.FillPolygon(brs, itArea.selectArea);
                            }
                            break;
                        case HotspotDrawMode.HDM_INVISIBLE:
                        case HotspotDrawMode.HDM_OUTLINE:
                            using (Pen p = new Pen(itArea.DrawColor)) {
                                e.Graphics.DrawPolygon(p, itArea.selectArea);
                            }
                            break;
                    }

                    // Correct areas are marked only while correct-answer recording is on.
                    if (recordCorrectAnswers && _answer.CorrectAnswersContains(i)) {
                        using (Pen p = new Pen(Theme.HotSpotCorrectCol1, 4)) {
                            e.Graphics.DrawPolygon(p, itArea.selectArea);
                        }
                        using (Pen p = new Pen(Theme.HotSpotCorrectCol2, 4)) {
                            p.DashPattern = new float[] {4, 3};
                            e.Graphics.DrawPolygon(p, itArea.selectArea);
                        }

                    }
                }
            }

            // Previews the shape being built: three or more points as a closed polygon, two as a
            // line, and a single point as a 20 px X.
            if (CurPathPoints != null && _shapeMode && CurPathPoints.Count > 0) {
                using (Pen p = new Pen(new SolidBrush(_shapeSelectColor), 2)) {

                    PointF[] parr = CurPathPoints.ToArray();
                    if (parr.Length > 2) {
                        e.Graphics.DrawPolygon(p, parr);
                    }
                    else if (parr.Length == 2) {
                        e.Graphics.DrawLine(p, parr[0], parr[1]);
                    }
                    else {
                        e.Graphics.DrawPolygon(p, new PointF[] {new PointF(parr[0].X, parr[0].Y), new PointF(parr[0].X - 10, parr[0].Y - 10), new PointF(parr[0].X, parr[0].Y),
                                                              new PointF(parr[0].X + 10, parr[0].Y - 10), new PointF(parr[0].X, parr[0].Y), new PointF(parr[0].X + 10, parr[0].Y + 10),
                                                              new PointF(parr[0].X, parr[0].Y), new PointF(parr[0].X - 10, parr[0].Y + 10)});
                    }
                }
            }
        }
        /// <summary>
        /// Starts collecting clicked points for the shape at iShapeIndex; c is used for the preview
        /// and becomes the area's DrawColor.
        /// </summary>
        public void StartShape(Color c, int iShapeIndex)
        {
            _shapeMode = true;
            _shapeSelectColor = c;
            _shapeIndex = iShapeIndex;
        }
        /// <summary>
        /// Commits the points to the area at iShapeIndex only when there are at least three, enough
        /// for a polygon. With fewer, the area is left unchanged, but the points are discarded and
        /// shape mode ends either way.
        /// </summary>
        public void EndShape(int iShapeIndex)
        {
            // check we have more than two points
            if (CurPathPoints.Count > 2) {
                _answer.getAnswer(iShapeIndex).selectArea = CurPathPoints.ToArray();
                _answer.getAnswer(iShapeIndex).DrawColor = _shapeSelectColor;
            }
            _shapeMode = false;
            CurPathPoints = new List<PointF>();
            _shapeIndex = -1;

            // Force update of question details - text widget won't see change
            ItemUpdate();
        }
        /// <summary>
        /// While a shape is being built, each click appends a point in control coordinates,
        /// skipping one that repeats the previous point. Otherwise, while recording correct
        /// answers, each area containing the click toggles its correct flag and is saved.
        /// </summary>
        protected override void backgroundPanel_Click(Object sender, MouseEventArgs e)
        {
            if (_shapeIndex != -1) {
                Point p = this.PointToClient(Control.MousePosition);
                // Clicking the same spot twice in a row adds only one point.
                if (CurPathPoints.Count == 0 || CurPathPoints[CurPathPoints.Count - 1] != p) {
                    CurPathPoints.Add(p);
                }
                backPanel.Invalidate();
                return;
            }
            else if (recordCorrectAnswers) {
                // Uses panel mouse coordinates directly because displayScale is 1 here.
                PointF mousePos = new PointF(e.X, e.Y);
                for (int i = 0; i < _answer.AnswerCount; i++) {
                    ItemArea itArea = _answer.getAnswer(i);
                    if (itArea != null) {
                        using (GraphicsPath gp = new GraphicsPath()) {
                            // An area without vertices leaves the path empty, so its region
                            // contains nothing and the click never matches it.
                            if (itArea.selectArea != null && itArea.selectArea.Length > 0)
                                gp.AddPolygon(itArea.selectArea);
                            using (Region Reg = new Region(gp)) {

                                if (Reg.IsVisible(mousePos)) {
                                    if (_answer.CorrectAnswersContains(i)) {
                                        _answer.removeCorrectAnswer(i);
                                        _answer.updateMeInStore();
                                        backPanel.Invalidate();
                                    }
                                    else if (_answer.MaxToSelect == 0 || _answer.correctCount < _answer.MaxToSelect) {
                                        _answer.addCorrectAnswer(i);
                                        _answer.updateMeInStore();
                                        backPanel.Invalidate();
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        #region public methods
        /// <summary>
        /// Switches correct-answer recording on or off and repaints so the correct outlines appear
        /// or disappear.
        /// </summary>
        public void selectCorrectAnswers(bool turnOn)
        {
            recordCorrectAnswers = turnOn;
            backPanel.Invalidate();
        }
        #endregion

        /// <summary>
        /// Add paint handler
        /// </summary>
        protected override void AddPaintHandler()
        {
            // Called from the base constructor, so the edit control attaches only its own paint
            // handler and never the base one.
            this.backPanel.Paint += new PaintEventHandler(this.backgroundPanel_Paint);
        }

        // Hand back panels to edit this answer
        ClientExam.QuestionWizard.SuperEditPanel[] IEditMode.GetEditPanels()
        {
            // The final panel needs init with the answer and this control; the other two take them
            // in their constructors.
            ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpotFinal pFinal = new ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpotFinal();
            pFinal.init(_answer, this);
            // Panels are handed back in this order: background image, hotspot areas, then the
            // final panel.
            return new ClientExam.QuestionWizard.SuperEditPanel[] {
                   new ClientExam.QuestionWizard.EditPanelGenericBackImg(_answer, this),
                   new ClientExam.QuestionWizard.HotSpotEditPanels.EditPanelHotSpots(_answer, this),
                   pFinal
            };
        }
        #endregion

        private bool _shapeMode;
        private Color _shapeSelectColor = Color.Black;
        /// <summary>
        /// -1 means no shape is being built; clicks test it to choose between adding shape points
        /// and other handling.
        /// </summary>
        private int _shapeIndex = -1;
        /// <summary>
        /// Points of the shape in progress, in control client coordinates.
        /// </summary>
        List<PointF> CurPathPoints = new List<PointF>();

        /// <summary>
        /// While true, clicks toggle correct answers and paint marks them.
        /// </summary>
        bool recordCorrectAnswers;

        /// <summary>
        /// Saves the whole question so other editors see changes made to its answer areas.
        /// </summary>
        private void ItemUpdate()
        {
            _question.updateMeInStore();
        }
    }

    /// <summary>
    /// Custom panel of hotspot control.  Displaces scrollable image such that it is never alignment
    /// off from displayed image.
    /// </summary>
    public class MyPanel : Panel
    {
        /// <summary>
        /// Creates an instance of MyPanel.
        /// </summary>
        public MyPanel()
        {
            // Double buffering lets the panel redraw its polygons and markers on each Invalidate
            // without visible flicker.
            DoubleBuffered = true;
        }

        /// <summary>
        /// Overrided as panel does some spurious scrollless when mouse event
        /// occurs.  Since the panel and image are the same size (or greater)
        /// there is no need to scroll it
        /// </summary>
        protected override Point ScrollToControl(System.Windows.Forms.Control activeControl)
        {
            // Returning the current location prevents the panel from
            // scrolling to the active control when the panel loses and regains focus
            return DisplayRectangle.Location;
        }
    }
}
