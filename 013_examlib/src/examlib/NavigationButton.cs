/*
 * Draws a clickable navigation button: a shaped face in the upper part of the control and the name
 * of its ButtonType as a caption in the strip below. The face's translucent background pattern and
 * icon are drawn once into two cached bitmaps, one plain and one for hover. Both are built
 * together on the first paint after creation or a resize. Each paint fills the face with a theme
 * colour and lays the matching bitmap over it. The colour depends on whether the control is
 * enabled, whether the pointer is over it and whether it is the Finish button. Mouse enter, move
 * and leave only invalidate, so hover is worked out afresh from the pointer position in every
 * paint. The same source also holds the application's Settings class, which exposes one shared,
 * synchronized instance.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Drawing.Text;
using System.Drawing.Drawing2D;
using System.Windows.Forms;



namespace examlib
{
    public class NavigationButton : System.Windows.Forms.UserControl
    {
        /// <summary>
        /// The chosen member selects the icon and also serves as the caption text, because OnPaint
        /// draws its name, for example "Next".
        /// </summary>
        public enum ButtonType { None, Begin, Prev, Next, Finish, Video, File, Audio};

        private Bitmap bmpCache;
        private Bitmap bmpCachehighlight ;

        /// <summary>
        /// Alpha 0 makes this colour fully transparent as drawn. It is the first colour given to
        /// Drawbck for the plain face.
        /// </summary>
        private Color half_trans_grey = Color.FromArgb(0, 128, 128, 128);
        /// <summary>
        /// Alpha 192 of 255, so three quarters opaque black. Both cached backgrounds use it as
        /// their second colour.
        /// </summary>
        private Color threequarterstransblack = Color.FromArgb(192, Color.Black);
        private Color transdarkgrey = Color.FromArgb(0, 64, 64, 64);
        /// <summary>
        /// Alpha 128 gives the two half-opaque greys below. They are assigned as the centre and
        /// surround colours of the gradient brush built around the arrow icons.
        /// </summary>
        private Color halftranslightgrey = Color.FromArgb(128, 192, 192, 192);
        private Color halftransdarkgrey = Color.FromArgb(128, 64, 64, 64);

        /// <summary>
        /// The caption font, a 14-point generic sans serif. It is used both to measure the caption
        /// and to draw it, so the text fits the strip left for it under the face.
        /// </summary>
        Font fnt = new Font(FontFamily.GenericSansSerif,14);

        public NavigationButton()
        {
            InitializeComponent();
            this.DoubleBuffered = true;
            
            // Reading Handle makes Windows Forms create the control's window handle now rather
            // than when the control is first shown.
            IntPtr x = this.Handle;

            MouseEnter += StartButton_MouseEnter;
            MouseLeave += StartButton_MouseLeave;
            MouseMove += StartButton_MouseMove;
            
        }

        /// <summary>
        /// Defaults to None, the first enum member, so a new button has no icon and the caption
        /// "None".
        /// </summary>
        ButtonType _btnFunction;

        /// <summary>
        /// The icon is drawn into the cached bitmaps, and these are rebuilt only after a resize. A
        /// value set after the first paint therefore changes the caption on the next repaint, but
        /// the icon only after the next resize.
        /// </summary>
        public ButtonType ButtonFunction
        {
            get { return _btnFunction; }
            set { _btnFunction = value; }
        } 

        /// <summary>
        /// Every pointer movement repaints, because the hover test in OnPaint reads the live
        /// pointer position.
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
        /// Both cached bitmaps are freed, so both are rebuilt at the new size on the next paint.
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

            // An enum name is always produced, so the caption is drawn for every button type,
            // including "None".
            string str = ButtonFunction.ToString();

            SizeF size = SizeF.Empty;

            if (str != null)
            {
                
                size = e.Graphics.MeasureString(str, this.fnt);
            }

            // The face takes the full width and the height left above the caption. A 90×80 control
            // with a caption 22 pixels high gets a face of 90×58.
            Rectangle buttonRect = new Rectangle(0, 0, this.Width, (int)(this.Height - size.Height));

            // The path shapes the face from the theme's corner radius and circular setting. It is
            // used for the cached backgrounds and for the live colour fill, and is disposed when
            // painting ends.
            using (GraphicsPath path = examlib.Usercontrols.DrawingUtils.CreateButtonPath(buttonRect, examdata.Theme.ButtonCornerRadius, examdata.Theme.circular))
            {
                Point p = PointToClient(MousePosition);
                MouseButtons buttonDown = Control.MouseButtons;
                // The pointer is turned into a 1×1 rectangle and tested against the whole control.
                // For example, p = (-5, 10) lies outside, so the plain look is used.
                bool highlight = new Rectangle(0, 0, Width, Height).IntersectsWith(new Rectangle(p, new System.Drawing.Size(1, 1)));

              


                try
                {
                  // Both bitmaps are built in one pass, so a null bmpCache is the single sign that
                  // a rebuild is needed. OnResize clears both.
                  if (bmpCache == null)
                    {
                      examlib.Usercontrols.DrawingUtils.IconType icon = examlib.Usercontrols.DrawingUtils.IconType.None;

                      // Begin and Prev share the left-pointing icon. Begin is told apart further
                      // down by an extra vertical bar.
                      switch (this._btnFunction)
                        {
                            case ButtonType.None:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.None;
                                break;
                            case ButtonType.Begin:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.PointLEFT;
                                break;
                            case ButtonType.Finish:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.Tick;
                                break;
                            case ButtonType.Next:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.PointRIGHT;
                                break;
                            case ButtonType.Prev:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.PointLEFT;
                                break;
                            case ButtonType.Video:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.Video;
                                break;
                            case ButtonType.Audio:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.Audio;
                                break;
                            case ButtonType.File:
                                icon = examlib.Usercontrols.DrawingUtils.IconType.File;
                                break;
                        }





                         // The bitmap covers the whole control, so it can be drawn unscaled at (0,
                         // 0) over the face.
                         bmpCache = new Bitmap(Width, Height);

                        using (Graphics gfx = Graphics.FromImage(bmpCache))
                        {
                            //Overall background
                            examlib.Usercontrols.DrawingUtils.Drawbck(gfx, half_trans_grey, threequarterstransblack, path);

                           
                            switch (icon)
                            {
                                case examlib.Usercontrols.DrawingUtils.IconType.None:
                                    break;
                                case examlib.Usercontrols.DrawingUtils.IconType.Tick:
                                    {
                                        using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new System.Drawing.Rectangle(Width, (int)(Height - size.Height), Width, (int)(Height - size.Height))))
                                        gfx.FillPath(Brushes.Yellow, pathCircle);
                                        break;
                                    }
                                default:
                                    {
                                        // Only the pointer icons reach this branch, because Video,
                                        // Audio and File take the else branch and None and Tick
                                        // have their own cases.
                                        if (icon != examlib.Usercontrols.DrawingUtils.IconType.Video && icon != examlib.Usercontrols.DrawingUtils.IconType.Audio && icon != examlib.Usercontrols.DrawingUtils.IconType.File)
                                        {
                                            // The arrow sits in the middle third of the face. With
                                            // Width 90 and a face height of 60, its rectangle is
                                            // (30, 20, 30, 20). It is filled with the theme's
                                            // NavigationBrush colour and outlined by a 2-pixel
                                            // black pen.
                                            using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new Rectangle(Width / 3, ((int)(Height - size.Height)) / 3, Width / 3, (Height - (int)size.Height) / 3)))
                                            using (PathGradientBrush brush = new PathGradientBrush(pathCircle))
                                            {
                                                brush.CenterColor = halftranslightgrey;
                                                Color[] surroundColours = { halftransdarkgrey };
                                                brush.SurroundColors = surroundColours;

                                                using (Brush b = new SolidBrush(examdata.Theme.NavigationBrush))
                                                    gfx.FillPath(b, pathCircle);
                                                using (Pen pn = new Pen(Color.Black, 2))
                                                    gfx.DrawPath(pn, pathCircle);
                                            }

                                            // The Begin bar runs down the left edge of the arrow's
                                            // box, from (W/3, h/3) to (W/3, 2h/3). With the
                                            // numbers above that is (30, 20) to (30, 40).
                                            if (ButtonFunction == ButtonType.Begin)
                                            {
                                                using (Pen pn1 = new Pen(Color.Black, 2))
                                                    gfx.DrawLine(pn1, Width / 3, ((int)(Height - size.Height)) / 3, Width / 3, (2 * ((int)(Height - size.Height))) / 3);
                                            }

                                        }
                                        else
                                        {
                                            using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new System.Drawing.Rectangle(Width, (int)(Height - size.Height), Width, (int)(Height - size.Height))))
                                            gfx.FillPath(Brushes.Yellow, pathCircle);
                                        }
                                        break;
                                    }


                            }    

                           


                        }

                        // The hover bitmap repeats the same layout. It uses the transdarkgrey
                        // background, and the Tick and media icons are filled black instead of
                        // yellow.
                        bmpCachehighlight = new Bitmap(Width, Height);

                        using (Graphics gfx = Graphics.FromImage(bmpCachehighlight))
                        {
                            //Overall background
                            examlib.Usercontrols.DrawingUtils.Drawbck(gfx,transdarkgrey, threequarterstransblack, path);

                           
                            switch (icon)
                            {
                                case examlib.Usercontrols.DrawingUtils.IconType.None:
                                    break;
                                case examlib.Usercontrols.DrawingUtils.IconType.Tick:
                                    {
                                        using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new System.Drawing.Rectangle(Width, (int)(Height - size.Height), Width, (int)(Height - size.Height))))
                                        gfx.FillPath(Brushes.Black, pathCircle);
                                        break;
                                    }
                                default:
                                    {
                                        if (icon != examlib.Usercontrols.DrawingUtils.IconType.Video && icon != examlib.Usercontrols.DrawingUtils.IconType.Audio && icon != examlib.Usercontrols.DrawingUtils.IconType.File)
                                        {
                                            using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new Rectangle(Width / 3, (int)(Height - size.Height) / 3, Width / 3, (int)(Height - size.Height) / 3)))
                                            using (PathGradientBrush brush = new PathGradientBrush(pathCircle))
                                            {
                                                brush.CenterColor = halftranslightgrey;
                                                Color[] surroundColours = { halftransdarkgrey };
                                                brush.SurroundColors = surroundColours;

                                                using (Brush b = new SolidBrush(examdata.Theme.NavigationBrush))
                                                    gfx.FillPath(b, pathCircle);
                                                using (Pen pn = new Pen(Color.Black, 2))
                                                    gfx.DrawPath(pn, pathCircle);
                                            }

                                            if (ButtonFunction == ButtonType.Begin)
                                            {
                                                using (Pen pn1 = new Pen(Color.Black, 2))
                                                    gfx.DrawLine(pn1, Width / 3, ((int)(Height - size.Height)) / 3, Width / 3, (2 * ((int)(Height - size.Height))) / 3);
                                            }


                                        }
                                        else
                                        {
                                            using (GraphicsPath pathCircle = examlib.Usercontrols.DrawingUtils.getPathForIcon(icon, new System.Drawing.Rectangle(Width, (int)(Height - size.Height), Width, (int)(Height - size.Height))))
                                            gfx.FillPath(Brushes.Black, pathCircle);
                                        }
                                        break;
                                    }


                            }    

                           


                        }


                    }





                }
                catch (Exception ex)
               {
                 // A failure while building the caches is logged and not thrown, so the paint goes
                 // on to the colour fill and the caption.
                 utils.Log.LogMessage("exam.client.navbutton",utils.LogLevel.ERROR,"NavigationButton: Exception OnPaint() {0}",ex.ToString());
                }
                
                // The plain theme colour is the starting point. It is kept for an enabled,
                // non-Finish button that is not hovered.
                Brush backBrush = new SolidBrush(examdata.Theme.NavigationButtonColourNoHightlight);
                try
                {
                    if (Enabled)
                    {
                        if (highlight)
                        {
                            

                            // The Finish button uses the exit-button colours in both hover states,
                            // so it stands apart from the other navigation buttons.
                            if (ButtonFunction == ButtonType.Finish)
                            {
                                backBrush = new SolidBrush(examdata.Theme.ExitButtonColorHighlight);
                            }
                            else
                            
                            {
                                backBrush = new SolidBrush(examdata.Theme.NavigationButtonColourHighlight);
                            }

                            

                            // The face is filled with solid colour first, then the cached bitmap,
                            // with its translucent pattern and icon, is laid over it. Reversing
                            // the order would hide the pattern.
                            e.Graphics.FillPath(backBrush, path);
                            e.Graphics.DrawImageUnscaled(bmpCachehighlight, 0, 0); //back rounded pattern from picture 

                        }
                        else
                        {
                           
                            if (ButtonFunction == ButtonType.Finish)
                            {
                                backBrush = new SolidBrush(examdata.Theme.ExitButtonColorNoHighlight);
                            }

                           
                            e.Graphics.FillPath(backBrush, path);

                            e.Graphics.DrawImageUnscaled(bmpCache, 0, 0); //back rounded pattern from picture 


                        }
                    }
                    else
                    {
                        // A disabled button ignores hover: it gets a white face under the plain
                        // bitmap.
                        backBrush = Brushes.White;
                        e.Graphics.FillPath(backBrush, path);
                        e.Graphics.DrawImageUnscaled(bmpCache, 0, 0); //back rounded pattern from picture 

                    }

                }
                catch (Exception eg)
                {
                    // Errors from filling or drawing the bitmaps are logged the same way, and the
                    // caption below is still drawn.
                    utils.Log.LogMessage("Exam.client.navbutton",utils.LogLevel.ERROR,"NavigationButton: Exception OnPaint() {0}",eg.ToString());
                }


                backBrush = null;

                if (str != null)
                {
                    using (Brush foreBrush = new SolidBrush(examdata.Theme.ForeColour))
                        e.Graphics.DrawString(str, fnt, foreBrush, new PointF(Width / 2 - size.Width / 2.0f, (float)(Height - size.Height)));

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
            // The two cached bitmaps belong to this control and are freed along with it.
            if (disposing)
            {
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

namespace ClientExam.Properties {
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        /// <summary>
        /// One instance is created when the class is first used. It is wrapped by
        /// ApplicationSettingsBase.Synchronized so that access to its settings is synchronized
        /// across threads.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        /// <summary>
        /// Every call returns that same shared instance.
        /// </summary>
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
    }
}
