/*
 * Shows a matching question as a set of bordered picture boxes placed at stored positions, and
 * lets the user drag from one box to another to record a pair. Each recorded pair is drawn as an
 * arrow. setQuestionToDisplay keeps the Match answer. DisplayControl rebuilds the boxes, tags each
 * with its item index, wires the mouse handlers and rebuilds the arrows from the pairs already
 * stored. A left-button drag over a box updates a temporary line; mouse up hit-tests the cursor
 * against the other boxes and calls addLink, which stores the pair and adds an arrow. The paint
 * handler draws the committed arrows, the drag line and the arrow picked for deletion, and
 * right-clicking an arrow opens a Delete menu.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using System.Threading;
using System.Windows.Forms;
using ClientExam;
using examlib.Usercontrols;

namespace examlib.UserControls.MatchUI
{
    public class MatchControl : CustomUserControl
    {
        /// <summary>
        /// Segment in this control's client coordinates. The x1,y1 end is drawn without a cap and
        /// the x2,y2 end with an arrowhead. leftID and rightID are the Tag indices of the boxes
        /// passed to addLink as from and to.
        /// </summary>
        protected class MyLine
        {
            public int leftID;
            public int rightID;
            public int x1;
            public int y1;
            public int x2;
            public int y2;
            public MyLine() { }
            public MyLine(int i_x1, int i_y1, int i_x2, int i_y2)
            {
                x1 = i_x1;
                y1 = i_y1;
                x2 = i_x2;
                y2 = i_y2;
            }
            public MyLine(int i_x1, int i_y1, int i_x2, int i_y2, int i_leftID, int i_rightID) :
                this(i_x1, i_y1, i_x2, i_y2)
            {
                leftID = i_leftID;
                rightID = i_rightID;
            }
            /// <summary>
            /// Declared without override, so it is only used through a MyLine-typed reference; a
            /// line from (10,20) to (30,40) formats as (10,20),(30,40).
            /// </summary>
            public string ToString()
            {
                return String.Format("({0},{1}),({2},{3})", x1, y1, x2, y2);
            }
        }

        /// <summary>
        /// Committed arrows. getLines hands out the live list itself, so callers enumerate and
        /// paint it directly.
        /// </summary>
        protected class ArrowList
        {
            List<MyLine> lines = new List<MyLine>();
            public ArrowList()
            {
            }

            public List<MyLine> getLines()
            {
                return lines;
            }

            public void Remove(MyLine delLine)
            {
                lines.Remove(delLine);
            }

            public void Clear()
            {
                lines.Clear();
            }

            /// <summary>
            /// Rejects a line whose end points equal an existing line's, in the same or the
            /// reversed direction; for example, with (10,20)-&gt;(50,60) stored,
            /// (50,60)-&gt;(10,20) is skipped. Only coordinates are compared, never the IDs.
            /// </summary>
            public void addLine(MyLine newLine)
            {
                foreach (MyLine line in lines)
                {
                    if (line.x1 == newLine.x1 && line.y1 == newLine.y1)
                    {
                        if (line.x2 == newLine.x2 && line.y2 == newLine.y2)
                        {
                            // nothing to do!
                            return;
                        }
                    }
                    else if (line.x2 == newLine.x1 && line.y2 == newLine.y1 && line.x1 == newLine.x2 && line.y1 == newLine.y2)
                    {
                        // nothing to do!
                        return;
                    }
                }
                lines.Add(newLine);
                utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "PAINT - DRAW ADDED - x1={0} y1={1} x2={2} y2={3}", newLine.x1, newLine.y1, newLine.x2, newLine.y2);
            }
        }


        /// <summary>
        /// Virtual so derived controls can supply their own list. ControlShutDown sets it to null,
        /// which is why redefineAllLinks and the paint handler check for null.
        /// </summary>
        protected virtual ArrowList Arrows { get { return _arrows; } set { _arrows = value; } }
        private ArrowList _arrows = new ArrowList();

        /// <summary>
        /// Boxes in the order of _answer.Answers, so a box's list index equals its Tag and
        /// pair.From/pair.To can index this list directly.
        /// </summary>
        protected List<PictureBox> answerRenderings = new List<PictureBox>();

        /// <summary>
        /// Line being dragged, or null when no drag is in progress; the paint handler draws it only
        /// while it is set.
        /// </summary>
        private MyLine tmpLine;
        protected examdata.client.examProperties.answers.Match _answer;
        private const int initYPos = 5;
        private const int middleGap = 400;

        private int lineThickness = 4;
        protected DevComponents.DotNetBar.ButtonX btnClear = new DevComponents.DotNetBar.ButtonX();
        private ContextMenuStrip rightClickMenu;
        private ToolStripMenuItem deleteItem;

        /// <summary>
        /// Arrow under the last right-click. It is painted in the highlight colour while set and
        /// cleared when the menu is left or used.
        /// </summary>
        private MyLine delLine;

        /// <summary>
        /// Set by any left-button move over a box and cleared on mouse up, so a plain click with no
        /// movement never creates a link.
        /// </summary>
        private bool MoveDragging;

        private System.ComponentModel.IContainer components;

        internal override string HowToStr()
        {
            return ClientShell.getLanguagePhrase("Drag one item to another to Create a Match");
        }

        /// <summary>
        /// The Paint handler is attached here rather than in DisplayControl, so redisplaying a
        /// question does not add it twice.
        /// </summary>
        public MatchControl()
        {
            InitializeComponent();
            
            // Add "Clear" button
            btnClear.Text = ClientShell.getLanguagePhrase("Clear Matches");
            btnClear.Click += new EventHandler(btnClear_Click);
            btnClear.Size = new Size(this.Size.Width, 35);
            this.Controls.Add(btnClear);

            this.Paint += new PaintEventHandler(backgroundPanel_Paint);
        }

        /// <summary>
        /// Questions that are null or have no Match answer are ignored, and the previous question
        /// stays shown.
        /// </summary>
        protected override void setQuestionToDisplay(examdata.client.examProperties.Question value)
        {
            if (value != null && value.answerDetail is examdata.client.examProperties.answers.Match)
            {
                _question = value;
                _answer = _question.answerDetail as
                        examdata.client.examProperties.answers.Match;
                UpdateLayout();
                Display();
            }
        }

        protected override void UpdateLayoutControl()
        {
            examdata.client.examProperties.Question tmp = QuestionToDisplay;
        }

        protected PictureBox createButton()
        {
            PictureBox button = new PictureBox();
            button.BorderStyle = BorderStyle.FixedSingle;
            return button;
        }

        /// <summary>
        /// Handlers are detached before Controls.Clear so the discarded boxes no longer call into
        /// this control; -= with a new delegate works because delegates compare by target and
        /// method.
        /// </summary>
        protected override void DisplayControl()
        {
            foreach (Control c in Controls)
            {
                if (c is PictureBox)
                {
                    RemoveHandlers((PictureBox)c);
                }
            }
            // Clear also removes the Clear button, so it is added back straight away.
            Controls.Clear();
            Controls.Add(btnClear);
            btnClear.Enabled = true;

            // The font is set before the boxes are built, because the text drawing and the
            // background image work item both use it.
            Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);

            this.SuspendLayout();
            this.BackColor = _answer.BackColor;
            answerRenderings.Clear();

            int i = 0;
            foreach (examdata.client.examProperties.answers.ItemLocation item in _answer.Answers)
            {
                PictureBox tmpPicBox = createButton();

                tmpPicBox.Location = item.Location;
                tmpPicBox.Size = item.Size;

                // Text is drawn in dark blue, wrapped inside a rectangle the size of the box. When
                // there is no text the box gets a blank bitmap of the same size.
                if (!String.IsNullOrEmpty(item.Text))
                {
                    // draw the text into the bitmap
                    tmpPicBox.Image = new Bitmap(tmpPicBox.Width, tmpPicBox.Height);
                    using (Graphics g = Graphics.FromImage(tmpPicBox.Image))
                    {
                        g.DrawString(item.Text, Font, Brushes.DarkBlue, new Rectangle(0, 0, tmpPicBox.Width, tmpPicBox.Height));
                    }
                }
                else
                {
                    tmpPicBox.Image = new Bitmap(tmpPicBox.Width, tmpPicBox.Height);
                }
                // uint.MaxValue means the item has no image. Otherwise the image ID, box, store,
                // text and font are queued to a thread-pool work item.
                if (item.ImageID != uint.MaxValue)
                {
                    ThreadPool.QueueUserWorkItem(new WaitCallback(DrawingUtils.SetPicBoxImageThreaded), new object[] { item.ImageID, tmpPicBox, item.MassStore, item.Text, Font });
                }
                // Item index, used as the pair ID in the answer and as the index into
                // answerRenderings.
                tmpPicBox.Tag = i;
                tmpPicBox.Visible = true;

                AddHandlers(tmpPicBox);
                answerRenderings.Add(tmpPicBox);

                Controls.Add(tmpPicBox);
                i++;
            }

            // Places the button along the bottom with 8-pixel side margins; with MinSize 600x400
            // it sits at (8,368) with size 584x32.
            btnClear.Location = new Point(8, _answer.MinSize.Height - 32);
            btnClear.Size = new Size(_answer.MinSize.Width - 16, 32);

            this.MinimumSize = _answer.MinSize;
            this.Size = MinimumSize;
            
            // Must run after answerRenderings is filled, because it looks boxes up by the stored
            // pair indices.
            redefineAllLinks();

            // The context menu is rebuilt on every display. Its Delete item removes whichever
            // arrow delLine points at.
            rightClickMenu = new ContextMenuStrip();
            deleteItem = new ToolStripMenuItem();
            rightClickMenu.Items.AddRange(new ToolStripItem[] { deleteItem });
            rightClickMenu.Size = new Size(153, 48);
            deleteItem.Size = new Size(152, 22);
            deleteItem.Text = ClientShell.getLanguagePhrase("Delete");
            deleteItem.Click += new EventHandler(deleteSelectedLink);
            this.rightClickMenu.MouseLeave += new System.EventHandler(this.rightClickMenu_MouseLeave);
            this.MouseUp += new MouseEventHandler(backgroundPanel_MouseUp);
            this.ResumeLayout();
            OnLayoutAnswerControl(new object(), EventArgs.Empty);
        }

        /// <summary>
        /// Right-click on the background itself. Each arrow is widened by the line thickness into a
        /// region, and the first one containing the cursor becomes delLine. The menu is then shown
        /// 10 pixels up and left of the pointer, so the pointer starts inside it.
        /// </summary>
        protected virtual void backgroundPanel_MouseUp(object sender, MouseEventArgs e)
        {
            if (!LockedNoMoreAnswers)
            {
                if (e.Button == System.Windows.Forms.MouseButtons.Right)
                {
                    Point pt = PointToClient(new Point(MousePosition.X, MousePosition.Y));
                    foreach (MyLine line in Arrows.getLines())
                    {
                        GraphicsPath path = new GraphicsPath();
                        path.AddLine(line.x1, line.y1, line.x2, line.y2);
                        path.Widen(new Pen(System.Drawing.Color.Blue, lineThickness));
                        Region region = new Region(path);
                        if (region.IsVisible(pt))
                        {
                            delLine = line;
                            ContextMenuStrip = rightClickMenu;
                            rightClickMenu.Show();
                            Point contextLocation = MousePosition;
                            Point newLocation = new Point(contextLocation.X, MousePosition.Y);
                            newLocation.Offset(-10, -10);
                            rightClickMenu.Location = newLocation;
                            Invalidate();
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Detaching the menu means later right-clicks elsewhere do not show it. Clearing delLine
        /// and repainting removes the highlight.
        /// </summary>
        private void rightClickMenu_MouseLeave(object sender, EventArgs e)
        {
            ContextMenuStrip = null;
            rightClickMenu.Hide();
            delLine = null;
            this.Invalidate();
        }

        /// <summary>
        /// Removes the arrow from both the drawn list and the stored answer, then reuses the leave
        /// handler to hide the menu and clear the highlight.
        /// </summary>
        private void deleteSelectedLink(Object sender, EventArgs e)
        {
            if (delLine != null)
            {
                Arrows.Remove(delLine);
                removeAnswer(delLine);
                rightClickMenu_MouseLeave(new Object(), EventArgs.Empty);
            }
        }

        protected virtual void removeAnswer(MyLine delLine)
        {
            _answer.removeUserAnswer(delLine.leftID, delLine.rightID);
        }

        /// <summary>
        /// Rebuilds every arrow from the pairs stored in the answer, with redefine=true so
        /// addUserAnswer is not called again for pairs that are already recorded. It runs on
        /// display and on resize, so arrows follow the boxes' current positions. With no boxes, the
        /// arrows are only cleared.
        /// </summary>
        protected virtual void redefineAllLinks()
        {
            if (null == Arrows)
            {
                return;
            }
            Arrows.Clear();
            if (_answer != null)
            {
                if (answerRenderings != null && answerRenderings.Count > 0)
                {
                    foreach (examdata.client.examProperties.answers.Match.MatchPair pair in _answer.UserAnswers)
                    {
                        addLink(answerRenderings[pair.From], answerRenderings[pair.To], true);
                    }
                }
            }
        }

        private void MatchControl_Resize(object sender, EventArgs e)
        {
            redefineAllLinks();
        }

        /// <summary>
        /// Ignored while answers are locked; otherwise both the stored pairs and the drawn arrows
        /// are cleared.
        /// </summary>
        private void btnClear_Click(object sender, EventArgs e)
        {
            if (!LockedNoMoreAnswers)
            {
                clearLinks();
            }
        }

        protected virtual void clearLinks()
        {
            _answer.clearUserAnswers();
            Arrows.Clear();
            this.Invalidate();
        }

        protected virtual void AddHandlers(PictureBox pic)
        {
            pic.MouseDown += new MouseEventHandler(GeneralMouseDown);
            pic.MouseUp += new MouseEventHandler(GeneralMouseUp);
            pic.MouseMove += new MouseEventHandler(GeneralMouseMove);
        }
        private void RemoveHandlers(PictureBox pic)
        {
            pic.MouseDown -= new MouseEventHandler(GeneralMouseDown);
            pic.MouseUp -= new MouseEventHandler(GeneralMouseUp);
            pic.MouseMove -= new MouseEventHandler(GeneralMouseMove);
        }

        /// <summary>
        /// Starts a fresh drag line with all coordinates zero. WinForms captures the mouse on
        /// button press, so the following move and up events go to this same source box.
        /// </summary>
        protected virtual void GeneralMouseDown(object obj, MouseEventArgs e)
        {
           
            if (obj is PictureBox)
            {
                tmpLine = new MyLine();
            }
        }

        /// <summary>
        /// The end point follows the cursor, converted to this control's client coordinates. The
        /// start point is clamped to the source box: the edge facing the cursor, or the middle on
        /// an axis where the cursor lies within the box. For a box at (100,50) of size 80x40 with
        /// the cursor at (300,60), y1=70 (inside vertically) and x1=180 (right edge).
        /// </summary>
        protected virtual void GeneralMouseMove(object sender, MouseEventArgs e)
        {
            utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "move drag={0}", e.Button == System.Windows.Forms.MouseButtons.Left);
            if (e.Button == System.Windows.Forms.MouseButtons.Left)
            {
                MoveDragging = true;
                PictureBox p = sender as PictureBox;
                if (p != null)
                {
                    if (tmpLine == null)
                    {
                        tmpLine = new MyLine();
                    }

                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "move - left={0} topGap={1}", Cursor.Position.X, Cursor.Position.Y);
                    Point pt = this.PointToClient(new Point(Cursor.Position.X, Cursor.Position.Y));
                    
                    tmpLine.x2 = pt.X;
                    tmpLine.y2 = pt.Y;

                    if (pt.Y < p.Location.Y)
                    {
                        tmpLine.y1 = p.Location.Y;
                    }
                    else if (pt.Y > p.Location.Y + p.Height)
                    {
                        tmpLine.y1 = p.Location.Y + p.Height;
                    }
                    else
                    {
                        tmpLine.y1 = p.Location.Y + (p.Height / 2);
                    }
                    if (pt.X < p.Location.X)
                    {
                        tmpLine.x1 = p.Location.X;
                    }
                    else if (pt.X > p.Location.X + p.Width)
                    {
                        tmpLine.x1 = p.Location.X + p.Width;
                    }
                    else
                    {
                        tmpLine.x1 = p.Location.X + (p.Width / 2);
                    }

                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "added{0} {1} {2} {3}", tmpLine.x1, tmpLine.y1, tmpLine.x2, tmpLine.y2);
                    this.Invalidate();
                }
            }
        }

        /// <summary>
        /// Builds a 2x2 rectangle around the cursor in client coordinates and links the dragged box
        /// to the first other box whose bounds touch it. Dropping on the source box or on empty
        /// space adds nothing. After the drag check the drag state is reset and a repaint removes
        /// the temporary line.
        /// </summary>
        protected virtual void GeneralMouseUp(object obj, MouseEventArgs e)
        {
            if (LockedNoMoreAnswers)
            {
                return;
            }

            Rectangle start = new Rectangle(this.PointToClient(new Point(Cursor.Position.X - 1, Cursor.Position.Y - 1)), new Size(2, 2));

            utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "sender={0}", start);

            utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "up drag={0}", MoveDragging);
            if (MoveDragging)
            {
                PictureBox outer = obj as PictureBox;
                if (outer != null)
                {
                    foreach (PictureBox inner in answerRenderings)
                    {
                        if (!inner.Equals(outer))
                        {
                            utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "label={0}", inner.Bounds);
                            if (inner.Bounds.IntersectsWith(start))
                            {
                                utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "intersects");
                                addLink(outer, inner, false);
                                break;
                            }
                        }
                    }
                }
            }
            MoveDragging = false;
            tmpLine = null;
            this.Invalidate();
        }

        /// <summary>
        /// Joins the facing sides of the two boxes. If from lies wholly left of to, the line runs
        /// from from's right middle to to's left middle: from at (10,10) 100x40 and to at (400,10)
        /// 100x40 gives (110,30)-&gt;(400,30). If from lies wholly right of to, the start is on
        /// to's right edge, so the arrowhead points at from. The vertical cases follow the same
        /// pattern, and boxes that overlap on both axes leave every coordinate at zero.
        /// </summary>
        protected virtual void addLink(PictureBox from, PictureBox to, bool redefine)
        {
            // determine which side of label to draw line
            int x0 = 0;
            int y0 = 0;
            int x1 = 0;
            int y1 = 0;
            
            if ((from.Location.X + from.Width) < to.Location.X)
            {
                x0 = from.Location.X + from.Width;
                y0 = from.Location.Y + (from.Height / 2);
                x1 = to.Location.X;
                y1 = to.Location.Y + (to.Height / 2);
            }
            else if ((from.Location.X) > (to.Location.X + to.Width))
            {
                x0 = to.Location.X + to.Width;
                y0 = to.Location.Y + (to.Height / 2);
                x1 = from.Location.X;
                y1 = from.Location.Y + (from.Height / 2);
            }
            else if ((from.Location.Y + from.Height) < to.Location.Y)
            {
                x0 = from.Location.X + (from.Width / 2);
                y0 = from.Location.Y + from.Height;
                x1 = to.Location.X+ (to.Width / 2);
                y1 = to.Location.Y;
            }
            else if ((from.Location.Y) > (to.Location.Y + to.Height))
            {
                x0 = to.Location.X + (to.Width / 2);
                y0 = to.Location.Y + to.Height;
                x1 = from.Location.X + (from.Width / 2);
                y1 = from.Location.Y;
            }
            // When rebuilding, the pair is already stored, so it is drawn directly. A new pair is
            // drawn only if addUserAnswer returns true. A zero coordinate is only logged, and the
            // line is still added.
            if (redefine || _answer.addUserAnswer((int)from.Tag, (int)to.Tag))
            {
                if ((x0 == 0) || (x1 == 0) || (y0 == 0) || (y1 == 0))
                {
                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.ERROR, "error new line was not set correctly");
                }
                Arrows.addLine(new MyLine(x0, y0, x1, y1, (int)from.Tag, (int)to.Tag));
                utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG, "link 1={0},{1} - {2},{3}", x0, y0, x1, y1);
                this.Invalidate();
            }
        }

        /// <summary>
        /// Draws the committed arrows first, then the drag line, then delLine in the highlight
        /// colour, so the highlight lands on top of the same arrow. Each pen is disposed after its
        /// line. Any exception is logged and not rethrown, so a failed paint leaves the form
        /// running.
        /// </summary>
        protected virtual void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            e.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
            try
            {
                Graphics g = e.Graphics;
                if (Arrows != null)
                {
                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG,"PAINT - inside arrows");
                    foreach (MyLine line in Arrows.getLines())
                    {
                        utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG,"PAINT - DRAW - x1={0} y1={1} x2={2} y2={3}", line.x1, line.y1, line.x2, line.y2);
                        using (Pen pen = new Pen(examdata.Theme.MatchLineCol, lineThickness))
                        {
                            pen.StartCap = LineCap.NoAnchor;
                            pen.EndCap = LineCap.ArrowAnchor;
                            g.DrawLine(pen, line.x1, line.y1, line.x2, line.y2);
                        }
                    }
                }

                // draw additional line for drag n drop movement
                if (tmpLine != null)
                {
                    using (Pen pen = new Pen(examdata.Theme.MatchLineCol, lineThickness))
                    {
                        pen.StartCap = LineCap.NoAnchor;
                        pen.EndCap = LineCap.ArrowAnchor;
                        g.DrawLine(pen, tmpLine.x1, tmpLine.y1, tmpLine.x2, tmpLine.y2);
                    }
                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG,"PAINT - tmpQuest line drawn");
                }
                if (delLine != null)
                {
                    using (Pen pen = new Pen(examdata.Theme.MatchHighlightCol, lineThickness))
                    {
                        pen.StartCap = LineCap.NoAnchor;
                        pen.EndCap = LineCap.ArrowAnchor;
                        g.DrawLine(pen, delLine.x1, delLine.y1, delLine.x2, delLine.y2);
                    }
                    utils.Log.LogMessage("exam.client.match", utils.LogLevel.DEBUG,"PAINT - delLine line drawn");
                }
            }
            catch (Exception exc)
            {
                utils.Log.LogMessage("exam.client.match", utils.LogLevel.ERROR, "PAINT - ERROR{0}", exc.ToString());
            }
        }

        /// <summary>
        /// Drops the boxes, the drag line and the arrow list; the null checks in redefineAllLinks
        /// and the paint handler then make them do nothing.
        /// </summary>
        protected override void ControlShutDown()
        {
            answerRenderings.Clear();
            tmpLine = null;
            Arrows = null;
        }

        /// <summary>
        /// Locks by disabling the whole control, so its boxes and the Clear button stop taking
        /// input.
        /// </summary>
        internal override void lockDisplayforMarking(bool lockDisplay)
        {
            Enabled = !lockDisplay;
        }

        internal override void OnScroll(Object sender, ScrollEventArgs e)
        {
            //don't scroll within match as it can get confusing when resizing etc
            return;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Resize is hooked to redefineAllLinks so arrow end points are recomputed from the boxes'
        /// current positions.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
            this.Name = "MatchControl";
            this.Resize += new System.EventHandler(this.MatchControl_Resize);
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
