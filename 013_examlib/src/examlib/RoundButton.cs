/*
 * Draws a clickable round or rounded button whose face sits above a caption taken from the
 * control's Text. It follows the same cached-bitmap scheme as the navigation button, but the two
 * cached bitmaps, plain and hover, hold only the translucent background pattern. An optional Icon
 * image is drawn on top, centred in the face, on every paint. Mouse enter, move and leave
 * invalidate the control, so the hover look follows the live pointer position. A resize discards
 * both caches, and the next paint rebuilds them at the new size.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using System.Windows.Forms;



namespace examlib
{
    public class RoundButton : System.Windows.Forms.UserControl
    {
        private Bitmap bmpCache;
        private Bitmap bmpCachehighlight ;

        /// <summary>
        /// Alpha 0 makes this colour fully transparent as drawn. It is the first colour given to
        /// Drawbck for the plain background.
        /// </summary>
        private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
        /// <summary>
        /// Alpha 192 of 255 black, the second colour for both cached backgrounds.
        /// </summary>
        private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
        private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
        private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
        private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);

        public RoundButton()
        {
            InitializeComponent();
            this.DoubleBuffered = true;
            
    

            MouseEnter += StartButton_MouseEnter;
            MouseLeave += StartButton_MouseLeave;
            MouseMove += StartButton_MouseMove;
            
        }

        /// <summary>
        /// The image is not part of the cached bitmaps, so a new value shows on the next repaint
        /// without a resize. The control never disposes it, so its owner keeps that duty.
        /// </summary>
        Image _icon;

        public Image Icon
        {
            get { return _icon; }
            set { _icon = value; }
        } 

        /// <summary>
        /// A repaint on every pointer movement keeps the hover test in OnPaint current.
        /// </summary>
        void StartButton_MouseMove(object sender, MouseEventArgs e)
        {
           
         Invalidate();
        }

        void StartButton_MouseLeave(object sender, EventArgs e)
        {
            Invalidate();
        }

        void StartButton_MouseEnter(object sender, EventArgs e)
        {
            Invalidate();
        }

        /// <summary>
        /// Clearing bmpCache forces both the plain and highlight backgrounds to be rebuilt at the
        /// new size.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            if (bmpCache != null) bmpCache.Dispose();
            if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
            bmpCache = null;
            bmpCachehighlight = null;
            base.OnResize(e);
        }

        protected override void OnPaint(PaintEventArgs e)
        {

            // The caption is measured with the control's own Font, so its height sets how much of
            // the control is left for the face.
            string str = this.Text;

            SizeF size = SizeF.Empty;

            if (str != null)
            {
                
                size = e.Graphics.MeasureString(str, Font);
            }

            // The face spans the full width above the caption strip. A 100×90 control with a
            // caption 20 pixels high gets a 100×70 face.
            Rectangle buttonRect = new Rectangle(0, 0, this.Width, (int)(this.Height - size.Height));

            using (GraphicsPath path = examlib.Usercontrols.DrawingUtils.CreateButtonPath(buttonRect, examdata.Theme.ButtonCornerRadius, examdata.Theme.circular))
            {
                Point p = PointToClient(MousePosition);
                MouseButtons buttonDown = Control.MouseButtons;
                // The pointer counts as hovering only while its client position lies inside the
                // control's bounds.
                bool highlight = new Rectangle(0, 0, Width, Height).IntersectsWith(new Rectangle(p, new System.Drawing.Size(1, 1)));

              


                try
                {
                  // Both backgrounds are built in one pass whenever bmpCache is null, which
                  // happens on the first paint and after each resize.
                  if (bmpCache == null)
                    {
                       






                         bmpCache = new Bitmap(Width, Height);

                        using (Graphics gfx = Graphics.FromImage(bmpCache))
                        {
                            //Overall background
                            examlib.Usercontrols.DrawingUtils.Drawbck(gfx, half_trans_grey, threequarterstransblack, path);




                           


                        }

                        bmpCachehighlight = new Bitmap(Width, Height);

                        using (Graphics gfx = Graphics.FromImage(bmpCachehighlight))
                        {
                            //Overall background
                            examlib.Usercontrols.DrawingUtils.Drawbck(gfx,transdarkgrey, threequarterstransblack, path);

                           

                           
                        }


                    }





                }
                catch (Exception ex)
               {
                 // A failure while building the caches is logged and not thrown, so painting
                 // continues.
                 utils.Log.LogMessage("Exam.client.roundbutton",utils.LogLevel.ERROR,"NavigationButton: Exception OnPaint() {0}",ex.ToString());
                }
                
                Brush backBrush = new SolidBrush(examdata.Theme.NavigationButtonColourNoHightlight);
                try
                {
                    if (Enabled)
                    {
                        if (highlight)
                        {
                            

                          
                            {
                                // The hover colour is used for an enabled button under the
                                // pointer, and the plain colour otherwise.
                                backBrush = new SolidBrush(examdata.Theme.NavigationButtonColourHighlight);
                            }

                            

                            // The solid colour goes down first, and the translucent cached pattern
                            // is laid over it.
                            e.Graphics.FillPath(backBrush, path);
                            e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0); //back rounded pattern from picture 

                        }
                        else
                        {
                           
                         
                            {
                                backBrush = new SolidBrush(examdata.Theme.NavigationButtonColourNoHightlight);
                            }

                           
                            e.Graphics.FillPath(backBrush, path);

                            e.Graphics.DrawImageUnscaled(bmpCache, 0, 0); //back rounded pattern from picture 


                        }
                    }
                    else 
                    {
                        // A disabled button shows a white face with the plain pattern, whatever
                        // the pointer is doing.
                        backBrush = Brushes.White;
                        e.Graphics.FillPath(backBrush, path);
                        e.Graphics.DrawImageUnscaled(bmpCache, 0, 0); //back rounded pattern from picture 

                    }

                    if(_icon!=null){
                        // The icon is centred in the face and not in the whole control. A 32×32
                        // icon on a 100×70 face is drawn at (34, 19).
                        e.Graphics.DrawImage(_icon,(Width/2)-(_icon.Width/2),(buttonRect.Height/2)-(_icon.Height/2));
                    }

                }
                catch (Exception eg)
                {
                    utils.Log.LogMessage("exam.client.roundbutton",utils.LogLevel.ERROR,"NavigationButton: Exception OnPaint() {0}",eg.ToString());
                }


                backBrush = null;

                if (str != null)
                {
                    using (Brush foreBrush = new SolidBrush(examdata.Theme.ForeColour))
                        e.Graphics.DrawString(str, Font, foreBrush, new PointF(Width / 2 - size.Width / 2.0f, (Height - size.Height)));

                }







            }



         

        }

        #region Component Designer generated code

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            if (disposing)
            {
                // The two cached bitmaps are owned by this control and freed with it. The Icon
                // image is left to its owner.
                if (bmpCache != null) bmpCache.Dispose();
                if (bmpCachehighlight != null) bmpCachehighlight.Dispose();
            }

            base.Dispose(disposing);
        }


        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            this.SuspendLayout();
            // 
            // NavigationButton
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
            this.ClientSize = new System.Drawing.Size(625, 396);
            this.Name = "NavigationButton";
            this.ResumeLayout(false);

        }

        #endregion
    }
}
