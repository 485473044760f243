/*
 * A vertical range picker made of two draggable buttons that stand for a lower and an upper mark
 * on a 0 to 100 scale, with 100 at the top. Dragging a button moves it along the gauge, clamps it
 * so the min button never sits above the max button, turns its top into a mark and raises
 * MinMaxChanged. Setting MinMark or MaxMark goes the other way: PositionButtons turns the marks
 * into button tops and repaints. OnPaint draws a centred track and fills the part between the two
 * buttons in green.
 */
using DevComponents.DotNetBar;
using examdata;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ClientExam.UserControls
{
    public class GradeRangeGauge : UserControl
    {
        /// <summary>
        /// Raised on every mouse move while a button is dragged; the MinMark and MaxMark setters do
        /// not raise it.
        /// </summary>
        public event EventHandler MinMaxChanged;
        private void FireChangeEvent()
        {
            if (MinMaxChanged != null)
                MinMaxChanged(this, new EventArgs());
        }
        private ButtonX btnMin = new ButtonX();
        private ButtonX btnMax = new ButtonX();


        /// <summary>
        /// Drag state per button: whether a drag is under way and where the pointer was inside the
        /// button when it began.
        /// </summary>
        private bool bDraggingMin;
        private Point minOrigMousePos = Point.Empty;
        private bool bDraggingMax;
        private Point maxOrigMousePos = Point.Empty;
        /// <summary>
        /// Marks in percent of the track; the defaults 0 and 100 start the gauge on the full range.
        /// The setters take any int without clamping.
        /// </summary>
        private int _minMark;
        private int _maxMark = 100;

        public GradeRangeGauge()
        {
            InitializeComponent();
            // Each button is half the control wide and 16 px high, 15 px wide at the designer
            // width of 30; PositionButtons then sets the real locations from the marks.
            btnMin.Size = new Size(this.Width / 2, 16);
            btnMin.ColorTable = eButtonColor.OrangeWithBackground;
            btnMax.Size = new Size(this.Width / 2, 16);
            btnMax.ColorTable = eButtonColor.OrangeWithBackground;
            btnMax.Location = new Point(this.Width / 2, 0);
            PositionButtons();
            this.Controls.AddRange(new Control[] { btnMin, btnMax });

            btnMin.MouseDown += new MouseEventHandler(btnMin_MouseDown);
            btnMin.MouseMove += new MouseEventHandler(btnMin_MouseMove);
            btnMin.MouseUp += new MouseEventHandler(btnMin_MouseUp);

            btnMax.MouseDown += new MouseEventHandler(btnMax_MouseDown);
            btnMax.MouseMove += new MouseEventHandler(btnMax_MouseMove);
            btnMax.MouseUp += new MouseEventHandler(btnMax_MouseUp);
        }


        #region Button event handlers.

        private void btnMin_MouseUp(object sender, MouseEventArgs e)
        {
            bDraggingMin = false;
        }


        private void btnMin_MouseMove(object sender, MouseEventArgs e)
        {
            if (bDraggingMin)
            {
                Point p = ((Control)sender).Location;
                // e.Location is relative to the button, so its change since mouse-down is how far
                // the pointer has moved; moving the button by that amount keeps the grab point
                // under the pointer for the next move.
                p.Offset(0, e.Location.Y - minOrigMousePos.Y);

                // First keep the button inside the gauge, then stop it at the max button; since
                // btnMax.Top is itself inside the gauge, the result stays in range.
                if (p.Y < 0)
                    p.Y = 0;
                if (p.Y > this.Height - btnMin.Height)
                    p.Y = this.Height - btnMin.Height;

                if (p.Y < btnMax.Top)
                    p.Y = btnMax.Top;

                btnMin.Location = p;
                // The mark is taken from the button top, rounded up. With Height 254 and a 16 px
                // button, a top of 119 gives 100 - (119/238*100) = 50, so the mark is 50.
                _minMark = (int)Math.Ceiling(100 - (p.Y / ((float)this.Height - btnMin.Height) * 100));
                btnMin.Text = string.Format("{0} Min", _minMark);
                FireChangeEvent();
            }
        }

        private void btnMin_MouseDown(object sender, MouseEventArgs e)
        {
            bDraggingMin = true;
            minOrigMousePos = e.Location;
            // Capture keeps mouse moves coming to the button when the pointer runs off it during a
            // fast drag.
            btnMin.Capture = true;
        }

        private void btnMax_MouseUp(object sender, MouseEventArgs e)
        {
            bDraggingMax = false;
        }


        private void btnMax_MouseMove(object sender, MouseEventArgs e)
        {
            if (bDraggingMax)
            {
                Point p = ((Control)sender).Location;
                p.Offset(0, e.Location.Y - maxOrigMousePos.Y);

                if (p.Y < 0)
                    p.Y = 0;
                if (p.Y > this.Height - btnMax.Height)
                    p.Y = this.Height - btnMax.Height;

                if (p.Y > btnMin.Top)
                    p.Y = btnMin.Top;

                btnMax.Location = p;
                // Same mapping as for the min button; both buttons are 16 px high, so
                // btnMin.Height gives the same travel.
                _maxMark = (int)Math.Ceiling(100 - (p.Y / ((float)this.Height - btnMin.Height) * 100));
                btnMax.Text = string.Format("{0} Max", _maxMark);
                FireChangeEvent();
            }
        }

        private void btnMax_MouseDown(object sender, MouseEventArgs e)
        {
            bDraggingMax = true;
            maxOrigMousePos = e.Location;
            btnMax.Capture = true;
        }

        #endregion

        #region OnPaint routines.
        protected override void OnPaintBackground(PaintEventArgs e)
        {
            //Prevent DDE from adding background image.
            return;
        }

        /// <summary>
        /// The surface is cleared here with the theme colour, so skipping the background paint
        /// loses nothing.
        /// </summary>
        protected override void OnPaint(PaintEventArgs e)
        {
            e.Graphics.Clear(Theme.BackColour);

            using (Pen p = new Pen(Theme.ForeColour))
            {
                // The 8 px track runs from the middle of a button at the top to the middle of a
                // button at the bottom.
                e.Graphics.DrawRectangle(p, new Rectangle((this.Width / 2) - 4, btnMin.Height / 2, 8, this.Height - btnMin.Height));

                // The green fill spans from the bottom of the max button to the top of the min
                // button, which is the chosen range.
                e.Graphics.FillRectangle(Brushes.Green, this.Width / 2 - 3, btnMax.Bottom, 6, btnMin.Top - btnMax.Bottom);
            }
        }
        #endregion

        public int MinMark
        {
            get { return _minMark; }
            set
            {
                _minMark = value;
                PositionButtons();
            }
        }
        public int MaxMark
        {
            get { return _maxMark; }
            set
            {
                _maxMark = value;
                PositionButtons();
            }
        }

        /// <summary>
        /// Each mark maps to a top over the travel h = Height - 16. With Height 254, h is 238 and a
        /// mark of 75 gives 2.38 * 25 = 59.5, truncated to 59. The min button sits at the left edge
        /// and the max button at the right edge, so both can share a height.
        /// </summary>
        private void PositionButtons()
        {
            btnMin.Text = string.Format("{0} Min", _minMark);
            btnMax.Text = string.Format("{0} Max", _maxMark);
            int h = this.Height - btnMin.Height;
            int mt = (int)((h / 100.0f) * (100 - _minMark));
            int xt = (int)((h / 100.0f) * (100 - _maxMark));
            btnMin.Location = new Point(0, mt);
            btnMax.Location = new Point(this.Width - btnMax.Width, xt);
            this.Invalidate();
        }



        protected override void OnResize(EventArgs e)
        {
            base.OnResize(e);
            // Buttons keep half the new width, and the tops are recomputed from the stored marks
            // so a resize keeps the same range.
            btnMin.Size = new Size(this.Width / 2, 16);
            btnMax.Size = new Size(this.Width / 2, 16);
            PositionButtons();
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
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // GradeRangeGauge
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "GradeRangeGauge";
            this.Size = new System.Drawing.Size(30, 254);
            this.ResumeLayout(false);

        }
        #endregion
        #endregion
    }
}
