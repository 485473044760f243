/*
 * Lets the user answer a hotspot question by clicking on a picture that holds polygon regions.
 * DisplayControl moves the background image onto backPanel and, when the parent's answer area is
 * smaller than the picture, shrinks it by one factor kept in displayScale; stored regions and
 * crosses stay in picture coordinates, paint multiplies by the scale and a click divides by it. In
 * the draw modes a click toggles the regions it falls in; in None mode a left click places a cross
 * and selects the regions under it, and a right click near a cross opens a menu to delete it.
 * backgroundPanel_Paint redraws regions, selections and crosses from the answer.
 */
using ClientExam;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;
using examlib.Usercontrols;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using utils;

namespace examlib.UserControls.HotSpotUI
{
    public class HotSpotCtrl : CustomUserControl
    {
        /// <summary>
        /// Set by setQuestionToDisplay; the other members read regions, selected regions and
        /// crosses from it.
        /// </summary>
        protected HotSpot _answer;
        /// <summary>
        /// The cross under the open delete menu, in picture coordinates; Point.Empty means none.
        /// </summary>
        private Point highlightPoint = Point.Empty;
        private ContextMenuStrip rightClickMenu;
        private ToolStripMenuItem deleteItem;
        /// <summary>
        /// Fills the control; its paint and mouse click events drive drawing and answering.
        /// </summary>
        protected MyPanel backPanel;

        #region constructor and interface functions
        public HotSpotCtrl()
        {
            this.InitializeComponent();
            this.DoubleBuffered = true;

            // Reading Handle makes the window handle exist from construction on.
            IntPtr h = this.Handle;
            // A virtual call from the constructor, so a derived override runs before the derived
            // constructor body.
            AddPaintHandler();
        }

        #endregion

        #region Event handlers
        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Click to mark your answer");
        }

        internal override void OnScroll(object sender, ScrollEventArgs e)
        {
        }
        /// <summary>
        /// Clamps a child's location so it stays inside its parent. With a parent 100 wide, a child
        /// 30 wide at X 90 moves to 70; a child wider than its parent ends at a negative X.
        /// </summary>
        private Point ValidateLocation(Point p, Control sender)
        {
            Control container = sender.Parent;
            if (p.X < 0)
                p.X = 0;
            if (p.Y < 0)
                p.Y = 0;
            if (p.X + sender.Width > container.Width)
                p.X = container.Width - sender.Width;
            if (p.Y + sender.Height > container.Height)
                p.Y = container.Height - sender.Height;
            return p;
        }
        #endregion

        #region display functions
        /// <summary>
        /// The minimum size is the larger of the background image size and the farthest region
        /// point plus one, truncated. With a 300 x 200 image and a point at (300.4, 50) the result
        /// is 301 x 200. An image ID of uint.MaxValue means there is no image.
        /// </summary>
        public override void calcMinSize()
        {
            Size r = new Size(0, 0);
            if (_answer.getBackgroundImageID() != uint.MaxValue)
            {
                Size temp = _answer.getBackgroundImage().Size;
                if (temp.Width > r.Width)
                    r.Width = temp.Width;
                if (temp.Height > r.Height)
                    r.Height = temp.Height;
            }

            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                ItemArea ia = _answer.getAnswer(i);
                float wi = 0;
                float hi = 0;
                if (ia.selectArea != null)
                {
                    foreach (PointF p in ia.selectArea)
                    {
                        if (wi < p.X)
                            wi = p.X;
                        if (hi < p.Y)
                            hi = p.Y;
                    }
                }
                if (wi > r.Width)
                    r.Width = (int)(wi + 1);
                if (hi > r.Height)
                    r.Height = (int)(hi + 1);
            }
            _answer.MinSize = r;
        }
        protected virtual void AddPaintHandler()
        {
            this.backPanel.Paint += new PaintEventHandler(this.backgroundPanel_Paint);
        }

        /// <summary>
        /// Questions whose detail is not a HotSpot are ignored.
        /// </summary>
        protected override void setQuestionToDisplay(Question value)
        {
            if (value.answerDetail is HotSpot)
            {
                this._question = value;
                this._answer = (HotSpot)_question.answerDetail;

                UpdateLayout();
                this.Display();
            }
        }

        protected override void UpdateLayoutControl()
        {
            //does nothing at the moment
            if (this.QuestionToDisplay != null)
            { }
        }

        protected override void DisplayControl()
        {
            // The image is taken off the control and shown on backPanel, top-left and unstretched,
            // beneath what backgroundPanel_Paint draws.
            backPanel.BackgroundImage = this.BackgroundImage;
            this.BackgroundImage = null;
            backPanel.BackgroundImageLayout = ImageLayout.None;

            Size s = _answer.MinSize;

            // The image size takes precedence over the stored MinSize.
            if (backPanel.BackgroundImage != null)
                s = backPanel.BackgroundImage.Size;
            double scale = 1;
            // Shrinks only, never enlarges, and keeps the aspect ratio by taking the smaller
            // ratio. With an 800 x 600 image and a 400 x 450 answer area, wScale is 0.5 and hScale
            // 0.75, so scale is 0.5 and the size 400 x 300.
            if (this.parentCtrl != null && (this.parentCtrl.WidthAnswer < s.Width || this.parentCtrl.HeightAnswer < s.Height))
            {
                double wScale = (double)this.parentCtrl.WidthAnswer / s.Width;
                double hScale = (double)this.parentCtrl.HeightAnswer / s.Height;
                if (wScale < hScale)
                    scale = wScale;
                else
                    scale = hScale;
                s = new Size((int)(s.Width * scale), (int)(s.Height * scale));
                if (backPanel.BackgroundImage != null)
                    backPanel.BackgroundImage = DrawingUtils.resizeImage(backPanel.BackgroundImage, s);
            }

            // Kept for paint and click handling, which convert between picture and screen
            // coordinates with it.
            this.displayScale = scale;
            this.MinimumSize = s;
            this.Size = this.MinimumSize;
            this.BackColor = _answer.BackColor;
            this.backPanel.BackColor = this.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            this.backPanel.Font = this.Font;

            // The delete menu is built anew on each display.
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            rightClickMenu.Size = new Size(153, 48);

            deleteItem.Size = new Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");

            deleteItem.Click += new EventHandler(deleteItem_Click);
            rightClickMenu.MouseLeave += new EventHandler(rightClickMenu_MouseLeave);

            OnLayoutAnswerControl(new object(), EventArgs.Empty);

            backPanel.Invalidate();
        }
        #endregion

        protected override void ControlShutDown()
        {
            //does nothing at the moment
        }

        #region marking display support functions (display correct answers)
        /// <summary>
        /// Disabling stops clicks, and in backgroundPanel_Paint it also turns on the marking of
        /// selected regions in None mode.
        /// </summary>
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            this.Enabled = !lockDisplay;
        }




        public void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            try
            {
                // Each region is drawn from its points scaled to the screen; OutlinePath draws the
                // polygon, FillPath fills it, and None draws nothing for the region itself.
                for (int i = 0; i < _answer.AnswerCount; i++)
                {
                    ItemArea ia = _answer.getAnswer(i);
                    if (ia != null)
                    {
                        if (ia.selectArea != null)
                        {
                            if (ia.selectArea.Length > 0)
                            {
                                PointF[] points = new PointF[ia.selectArea.Length];
                                for (int j = 0; j < ia.selectArea.Length; j++)
                                {
                                    points[j] = new PointF(ia.selectArea[j].X * (float)this.displayScale, ia.selectArea[j].Y * (float)this.displayScale);
                                }

                                switch (_answer.hotSpotMode)
                                {
                                    case HotspotDrawMode.OutlinePath:
                                        using (Pen drawPen = new Pen(Theme.DragDropUserCol))
                                        {
                                            e.Graphics.DrawPolygon(drawPen, points);
                                        }
                                        break;
                                    case HotspotDrawMode.FillPath:
                                        using (Brush drawBrush = new SolidBrush(Theme.DragDropUserCol))
                                        {
                                            e.Graphics.FillPolygon(drawBrush, points);
                                        }
                                        break;
                                }
                                // The condition reduces to "not (enabled and None mode)", so in
                                // None mode selected regions are marked only while the control is
                                // disabled, as during marking.
                                if ((this.Enabled && _answer.hotSpotMode != HotspotDrawMode.None) || !this.Enabled)
                                {
                                    if (_answer.UserAnswersContains(i))
                                    {
                                        // A selected region gets a solid 4 px outline with a
                                        // dashed 4-on, 3-off outline in a second colour on top.
                                        using (Pen p = new Pen(Theme.HotSpotCorrectCol1, 4))
                                        {
                                            e.Graphics.DrawPolygon(p, points);
                                        }

                                        using (Pen p2 = new Pen(Theme.HotSpotCorrectCol2, 4))
                                        {
                                            p2.DashPattern = new float[] { 4, 3 };
                                            e.Graphics.DrawPolygon(p2, points);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                // In None mode each cross is drawn as two halves meeting at the point: lines to
                // the lower-left and upper-left in one colour, to the upper-right and lower-right
                // in the other. The 10 px arms are screen pixels and do not scale.
                if (_answer.hotSpotMode == HotspotDrawMode.None && _answer.hasSelectedPoints())
                {
                    for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                    {
                        Point p = _answer.getSelectedPoint(i);
                        float segmentX = p.X * (float)displayScale;
                        float segmentY = p.Y * (float)displayScale;

                        using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotCorrectCol1), 2))
                        {
                            e.Graphics.DrawPolygon(pen, new PointF[] { new PointF(segmentX, segmentY), new PointF(segmentX - 10, segmentY + 10), new PointF(segmentX, segmentY), new PointF(segmentX - 10, segmentY - 10) });
                        }
                        using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotCorrectCross2), 2))
                        {
                            e.Graphics.DrawPolygon(pen, new PointF[] { new PointF(segmentX, segmentY), new PointF(segmentX + 10, segmentY - 10), new PointF(segmentX, segmentY), new PointF(segmentX + 10, segmentY + 10) });
                        }
                    }
                    // The cross picked for deletion has its left half redrawn in the highlight
                    // colour.
                    if (!highlightPoint.IsEmpty)
                    {
                        float segmentX = highlightPoint.X * (float)displayScale;
                        float segmentY = highlightPoint.Y * (float)displayScale;

                        using (Pen pen = new Pen(new SolidBrush(Theme.HotSpotHighLightCol), 2))
                        {
                            e.Graphics.DrawPolygon(pen, new PointF[] { new PointF(segmentX, segmentY), new PointF(segmentX - 10, segmentY + 10), new PointF(segmentX, segmentY), new PointF(segmentX - 10, segmentY - 10) });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure is logged and its text drawn in red at the top-left.
                Log.LogMessage("exam.client.hotspotcontrol", LogLevel.Error, "exception in backgroundpanel_paint error={0}", ex);
                e.Graphics.DrawString(ex.ToString(), this.Font, Brushes.Red, new PointF(0, 0));
            }
        }

        #endregion

        /// <summary>
        /// Does nothing once answers are locked.
        /// </summary>
        protected virtual void backgroundPanel_Click(object sender, MouseEventArgs e)
        {
            if (LockedNoMoreAnswers)
                return;

            // The pointer position is taken in this control's client coordinates and divided by
            // the scale into picture coordinates; at scale 0.5 a click at (100, 40) becomes (200,
            // 80).
            PointF mousePos = (PointF)PointToClient(Control.MousePosition);
            mousePos = new PointF(mousePos.X / (float)this.displayScale, mousePos.Y / (float)this.displayScale);

            bool addRegion = _answer.hotSpotMode != HotspotDrawMode.None;
            if (_answer.hotSpotMode == HotspotDrawMode.None)
            {
                var intPos = Point.Round(mousePos);
                if (e.Button == MouseButtons.Left)
                {
                    //add point to grid
                    if ((_answer.MaxToSelect == 0 && _answer.getSelectedPointCount() < 70) || _answer.getSelectedPointCount() < _answer.MaxToSelect)
                    {
                        _answer.addSelectedPoint(intPos);
                        addRegion = true;
                    }
                }
                else if (e.Button == MouseButtons.Right)
                {
                    //looking for a segment selected to delete
                    var segRect = new Rectangle(intPos, new Size(20, 20));
                    // A square of 20 picture pixels centred on the click, which is 10 screen
                    // pixels at scale 0.5; Rectangle.Contains includes the left and top edges but
                    // not the right and bottom.
                    segRect.Offset(-10, -10);
                    // The loop does not stop at a hit, so with several crosses in the square the
                    // last one becomes highlightPoint.
                    for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                    {
                        Point p = _answer.getSelectedPoint(i);
                        if (segRect.Contains(p))
                        {
                            this.highlightPoint = p;
                            this.ContextMenuStrip = rightClickMenu;
                            rightClickMenu.Show();
                            // The menu is placed so the pointer is 5 px inside it, since leaving
                            // the menu closes it.
                            Point location = new Point(MousePosition.X, MousePosition.Y);
                            location.Offset(-5, -5);
                            rightClickMenu.Location = location;
                        }
                    }
                }
            }

            Log.LogMessage("exam.client.hotspot", LogLevel.Info, "MouseClick Location={0}", mousePos.ToString());
            // The region hit test runs after the point handling on every click in a draw mode, and
            // in None mode only when a cross was added.
            if (addRegion)
                populateAnswers(mousePos);
            backPanel.Invalidate();
        }

        /// <summary>
        /// Visits the correct regions first and then every other index once. Each region containing
        /// the point is toggled in the draw modes; in None mode it is only added, never removed.
        /// Adds stop at MaxToSelect unless it is 0. The order matters near the limit: with
        /// MaxToSelect 1 and overlapping regions 2 and 5 where 5 is correct, 5 is added first and 2
        /// is then refused.
        /// </summary>
        private void populateAnswers(PointF mousePos)
        {
            //check each region in turn
            List<int> gathered = new List<int>(_answer.AnswerCount);
            for (int i = 0; i < _answer.correctCount; i++)
            {
                gathered.Add(_answer.getCorrectAnswer(i));
            }
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                if (!gathered.Contains(i))
                    gathered.Add(i);
            }

            foreach (int i in gathered)
            {
                ItemArea ia = _answer.getAnswer(i);
                if (ia != null)
                {
                    Log.LogMessage("exam.client.hotspot", LogLevel.Info, "IA bounds={0}", ia.selectArea);
                    using (System.Drawing.Drawing2D.GraphicsPath gp = new System.Drawing.Drawing2D.GraphicsPath())
                    {
                        if (ia.selectArea != null && ia.selectArea.Length > 0)
                        {
                            gp.AddPolygon(ia.selectArea);
                            using (Region r = new Region(gp))
                            {
                                // Region.IsVisible tests whether the point lies inside the
                                // polygon.
                                if (r.IsVisible(mousePos))
                                {
                                    if (_answer.UserAnswersContains(i))
                                    {
                                        if (_answer.hotSpotMode != HotspotDrawMode.None)
                                            _answer.removeUserAnswer(i);
                                    }
                                    else
                                    {
                                        if (_answer.MaxToSelect == 0 || (_answer.UserCount < _answer.MaxToSelect))
                                            _answer.addUserAnswer(i);
                                    }
                                }
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Detaches and hides the menu, clears the highlight and repaints so the highlighted half
        /// returns to its normal colour.
        /// </summary>
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            this.ContextMenuStrip = null;
            rightClickMenu.Hide();
            highlightPoint = Point.Empty;
            backPanel.Invalidate();
        }

        /// <summary>
        /// In None mode regions are only ever added, so removing a cross clears all selected
        /// regions and reruns the region test for each remaining cross.
        /// </summary>
        private void deleteItem_Click(object sender, EventArgs e)
        {
            if (!highlightPoint.IsEmpty)
            {
                _answer.removeSelectedPoint(highlightPoint);
                _answer.ClearUserAnswers();
                for (int i = 0; i < _answer.getSelectedPointCount(); i++)
                {
                    this.populateAnswers(_answer.getSelectedPoint(i));
                }
                // Reuses the leave handler to close the menu and repaint.
                rightClickMenu_MouseLeave(new object(), EventArgs.Empty);
            }
        }


        #region ---------------------------- VISUAL Component Designer stuff below ------------------------
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                    components.Dispose();
            }
            // base.Dispose disposes the child controls, backPanel among them.
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.backPanel = new MyPanel();
            this.SuspendLayout();
            // 
            // backPanel
            // 
            this.backPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.backPanel.MouseClick += new System.Windows.Forms.MouseEventHandler(this.backgroundPanel_Click);
            // 
            // HotSpotCtrl
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Controls.Add(this.backPanel);
            this.Name = "HotSpotCtrl";
            this.Size = new System.Drawing.Size(481, 411);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
        #endregion

    }
}
