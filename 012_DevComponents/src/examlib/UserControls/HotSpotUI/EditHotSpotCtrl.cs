/*
 * Edits hotspot answers in two modes: the author either clicks points onto a background panel to
 * build a polygon area, or clicks existing areas to mark them as correct. StartShape arms point
 * capture for one answer index, each click on the panel then appends a point, and EndShape stores
 * the polygon on that answer and saves the question. selectCorrectAnswers switches clicks to
 * toggling correct answers, and each toggle is saved through the answer at once.
 * backgroundPanel_Paint draws the areas, the correct-answer outlines and the shape in progress
 * from this shared state. MyPanel is a double-buffered panel that keeps its scroll position when a
 * child gets focus.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Drawing;
using DevComponents.DotNetBar;
using ClientExam.QuestionWizard;
using ClientExam.QuestionWizard.HotSpotEditPanels;
using examlib.Usercontrols;
using examdata;
using examdata.client.examProperties;
using examdata.client.examProperties.answers;

namespace examlib.UserControls.HotSpotUI
{
    public class EditHotSpotCtrl : HotSpotCtrl, IEditMode
    {
        /// <summary>
        /// Set once Parent_SizeChanged is hooked to a parent, so DisplayControl subscribes only the
        /// first time it finds a parent.
        /// </summary>
        bool parentsizechangedHandlerAdded;
        /// <summary>
        /// The control whose SizeChanged is currently hooked; OnParentChanged unhooks it when this
        /// control moves to another parent.
        /// </summary>
        private Control _sizeChangedParent;
        private Color _shapeSelectColor = Color.Black;
        /// <summary>
        /// Answer index that receives the shape being drawn; -1 means no shape is in progress and
        /// clicks are not captured as points.
        /// </summary>
        private int _shapeIndex = -1;
        private bool _shapeMode;
        /// <summary>
        /// Points of the polygon being drawn, in this control's client coordinates; EndShape
        /// replaces the list with an empty one.
        /// </summary>
        private List<PointF> CurPathPoints = new List<PointF>();
        /// <summary>
        /// When true, clicks toggle areas as correct answers and paint adds the correct-answer
        /// highlight.
        /// </summary>
        private bool recordCorrectAnswers;

        public EditHotSpotCtrl()
        {
        }

        void Parent_SizeChanged(object sender, EventArgs e)
        {
            if (this.Parent == null)
                return;
            // Keeps an 8-pixel margin on each side: a 600x400 parent client area gives a 584x384
            // control.
            this.Size = new Size(this.Parent.ClientRectangle.Width - 16, this.Parent.ClientRectangle.Height - 16);
        }

        protected override void OnParentChanged(EventArgs e)
        {
            // Rewires only after DisplayControl has hooked a parent; the first subscription is
            // made there, not here.
            if (_sizeChangedParent != null && _sizeChangedParent != this.Parent)
            {
                _sizeChangedParent.SizeChanged -= new EventHandler(Parent_SizeChanged);
                _sizeChangedParent = this.Parent;
                if (_sizeChangedParent != null)
                    _sizeChangedParent.SizeChanged += new EventHandler(Parent_SizeChanged);
                // When the control is removed the flag clears, so the next DisplayControl hooks
                // whatever parent it then has.
                parentsizechangedHandlerAdded = _sizeChangedParent != null;
            }
            base.OnParentChanged(e);
        }

        public override void showPanelForBackground()
        {
            Display();
        }

        protected override void DisplayControl()
        {
            Size minSize = _answer.MinSize;
            displayScale = 1;
            this.MinimumSize = minSize;
            // Starts at the stored minimum size; fitting to the parent or clamping below may
            // replace it.
            this.Size = this.MinimumSize;
            this.BackColor = _answer.BackColor;
            backPanel.BackColor = this.BackColor;
            this.Font = DrawingUtils.getFontFromNameAndSize(_answer.FontFamily, _answer.FontSize);
            backPanel.Font = this.Font;
            backPanel.Invalidate();
            // The image moves to backPanel, top-left and unscaled, and is cleared here so it is
            // painted only on the panel that also carries the drawn areas.
            backPanel.BackgroundImage = this.BackgroundImage;
            this.BackgroundImage = null;
            backPanel.BackgroundImageLayout = ImageLayout.None;

            if (this.Parent != null)
            {
                this.Size = new Size(this.Parent.ClientRectangle.Width - 16, this.Parent.ClientRectangle.Height - 16);

                // Subscribes only once; later moves between parents are handled by
                // OnParentChanged.
                if (parentsizechangedHandlerAdded == false)
                {
                    this.Parent.SizeChanged += new EventHandler(Parent_SizeChanged);
                    _sizeChangedParent = this.Parent;
                    parentsizechangedHandlerAdded = true;
                }
            }
            else
            {
                // Without a parent, each dimension is raised on its own to at least
                // StaticValues.minSize.
                if (this.Width < StaticValues.minSize.Width)
                {
                    this.Size = new Size(StaticValues.minSize.Width, this.Height);
                }
                if (this.Height < StaticValues.minSize.Height)
                {
                    this.Size = new Size(this.Width, StaticValues.minSize.Height);
                }
            }

            OnLayoutAnswerControl(new Object(), EventArgs.Empty); 
        }

        private void backgroundPanel_Paint(object sender, PaintEventArgs e)
        {
            using (Pen redPen = new Pen(Color.Black))
            {
                e.Graphics.DrawRectangle(redPen, new Rectangle(0, 0, this.Width - 1, this.Height - 1));
            }

            // Areas with no points or a transparent draw colour are skipped entirely, including
            // their correct-answer highlight.
            for (int i = 0; i < _answer.AnswerCount; i++)
            {
                ItemArea cur = _answer.getAnswer(i);
                if (cur.selectArea != null && cur.selectArea.Length > 0 && cur.DrawColor != Color.Transparent)
                {
                    switch (_answer.hotSpotMode)
                    {
                        // None is drawn like OutLine, so only Filled paints the interior.
                        case HotspotDrawMode.None:
                        case HotspotDrawMode.OutLine:
                            using (Pen pen = new Pen(cur.DrawColor))
                                e.Graphics.DrawPolygon(pen, cur.selectArea);
                            break;
                        case HotspotDrawMode.Filled:
                            using (Brush brush = new SolidBrush(cur.DrawColor))
                                e.Graphics.FillPolygon(brush, cur.selectArea);
                            break;
                    }

                    if (recordCorrectAnswers)
                    {
                        // A correct area is outlined twice at 4 pixels, solid and then dashed 4 on
                        // and 3 off, giving a two-colour striped border.
                        if (_answer.CorrectAnswersContains(i))
                        {
                            using (Pen pen = new Pen(Theme.HotSpotCorrectCol1, 4))
                                e.Graphics.DrawPolygon(pen, cur.selectArea);
                            using (Pen pen = new Pen(Theme.HotSpotCorrectCol2, 4))
                            {
                                pen.DashPattern = new float[] { 4, 3 };
                                e.Graphics.DrawPolygon(pen, cur.selectArea);
                            }
                        }
                    }
                }
            }

            // The shape in progress shows only in shape mode: three or more points as a closed
            // polygon, two as a line, and a single point as a cross of four 10-pixel spokes.
            if (CurPathPoints != null && _shapeMode && CurPathPoints.Count > 0)
            {
                using (Pen pen = new Pen(new SolidBrush(_shapeSelectColor), 2))
                {
                    var points = CurPathPoints.ToArray();
                    if (points.Length > 2)
                        e.Graphics.DrawPolygon(pen, points);
                    else if (points.Length == 2)
                        e.Graphics.DrawLine(pen, points[0], points[1]);
                    else
                        e.Graphics.DrawPolygon(pen, new[]
                                                      {
                                                          new PointF(points[0].X, points[0].Y),
                                                          new PointF(points[0].X - 10, points[0].Y - 10),
                                                          new PointF(points[0].X, points[0].Y),
                                                          new PointF(points[0].X + 10, points[0].Y - 10),
                                                          new PointF(points[0].X, points[0].Y),
                                                          new PointF(points[0].X + 10, points[0].Y + 10),
                                                          new PointF(points[0].X, points[0].Y),
                                                          new PointF(points[0].X - 10, points[0].Y + 10),
                                                      });
                }
            }
        }

        /// <summary>
        /// Must come before clicks on the panel, because setting _shapeIndex is what makes
        /// backgroundPanel_Click record points.
        /// </summary>
        public void StartShape(Color c, int iShapeIndex)
        {
            _shapeMode = true;
            _shapeSelectColor = c;
            _shapeIndex = iShapeIndex;
        }

        public void EndShape(int iShapeIndex)
        {
            // A polygon needs at least three points; with fewer the captured points are discarded
            // and the answer keeps its previous area.
            if (CurPathPoints.Count > 2)
            {
                _answer.getAnswer(iShapeIndex).selectArea = CurPathPoints.ToArray();
                _answer.getAnswer(iShapeIndex).DrawColor = _shapeSelectColor;
            }
            _shapeMode = false;
            CurPathPoints = new List<PointF>();
            _shapeIndex = -1;
            // The question is saved even when no area was stored.
            ItemUpdate();
        }

        protected override void backgroundPanel_Click(object sender, MouseEventArgs e)
        {
            if (_shapeIndex != -1)
            {
                // Uses the cursor position rather than the event coordinates, converted to this
                // control's client coordinates.
                Point pt = PointToClient(MousePosition);
                // Skips a point equal to the last one, so clicking twice on the same spot adds no
                // zero-length edge.
                if (CurPathPoints.Count == 0 || CurPathPoints[CurPathPoints.Count - 1] != pt)
                    CurPathPoints.Add(pt);

                backPanel.Invalidate();

            }
            else if (recordCorrectAnswers)
            {
                PointF pt = new PointF(e.X, e.Y);
                // Every area containing the point is toggled, so a click inside two overlapping
                // areas changes both.
                for (int i = 0; i < _answer.AnswerCount; i++)
                {
                    ItemArea answerArea = _answer.getAnswer(i);
                    if (answerArea != null)
                    {
                        using (System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath())
                        {
                            // An area with no points gives an empty region that no click can hit.
                            if (answerArea.selectArea != null && answerArea.selectArea.Length > 0)
                                path.AddPolygon(answerArea.selectArea);

                            using (Region selectReg = new Region(path))
                            {
                                if (selectReg.IsVisible(pt))
                                {
                                    // Removing always works; adding needs MaxToSelect to be 0,
                                    // meaning no limit, or fewer areas marked than MaxToSelect, so
                                    // at the limit a click on an unmarked area does nothing.
                                    if (_answer.CorrectAnswersContains(i))
                                    {
                                        _answer.removeCorrectAnswer(i);
                                        _answer.updateMeInStore();
                                        backPanel.Invalidate();
                                    }
                                    else if ((_answer.MaxToSelect == 0) || (_answer.correctCount < _answer.MaxToSelect))
                                    {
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

        public void selectCorrectAnswers(bool turnOn)
        {
            // Repaints so the correct-answer outlines appear or disappear at once.
            recordCorrectAnswers = turnOn;
            backPanel.Invalidate();
        }

        protected override void AddPaintHandler()
        {
            backPanel.Paint += new PaintEventHandler(backgroundPanel_Paint);
        }

        // return the panels that manipulate this question
        SuperEditPanel[] IEditMode.GetEditPanels()
        {
            // Panels are returned in this order: background image, hotspot areas, then the final
            // panel, which must first be given this answer and control through init.
            EditPanelHotSpotFinal bp = new EditPanelHotSpotFinal();
            bp.init(_answer, this);
            return new SuperEditPanel[] {
                    new EditPanelGenericBackImg(_answer, this),
                    new EditPanelHotSpots(_answer, this),
                    bp
                };
        }

        private void ItemUpdate()
        {
            // Saves through the question rather than the answer, unlike the correct-answer
            // toggles.
            _question.updateMeInStore();
        }

    }

    public class MyPanel : Panel
    {
        public MyPanel()
        {
            // Double buffering avoids flicker when the panel is repainted.
            DoubleBuffered = true;
        }

        protected override Point ScrollToControl(Control activeControl)
        {
            // Returning the current scroll origin stops the panel from scrolling a focused child
            // into view.
            return DisplayRectangle.Location;
        }
    }
}
