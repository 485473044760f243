using System;
using System.Collections.Generic;
using System.Text;
using examdata.client.examProperties;
using System.Windows.Forms;
using examdata.client;
using LanviRo;
using utils;
using examdata.client.examProperties.answers;
using ClientExam;
using examdata;
using DevComponents.DotNetBar;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Text;
using System.IO;
using stores;

namespace examlib.Usercontrols
{
    public class DrawingUtils
    {
        public enum IconType {None,PointUP,PointDOWN,PointLEFT,PointRIGHT,Tick,Video,Audio,File };
        private static Color[] _selectionColors = StaticValues.HotspotColors;



        /// <summary>
        /// gets a selection color with index modulo number of colors
        /// </summary>
        public static Color getSelectionColors(int val)
        {


            // Indices past the palette wrap around, so for example with 8 colours, index 9 gives
            // colour 1. A negative index makes the remainder negative and the array access throws.
            val = val % _selectionColors.Length;
            return _selectionColors[val];


        }


        internal static CheckBox createChkButton(Color backColor)
        {
            CheckBox btn = new CheckBox();

            btn.Appearance = System.Windows.Forms.Appearance.Button;
            btn.BackgroundImageLayout = ImageLayout.Center;

            btn.CheckAlign = ContentAlignment.MiddleRight;
            btn.ImageAlign = ContentAlignment.MiddleRight;
            btn.TextAlign = ContentAlignment.MiddleCenter;
            btn.TextImageRelation = TextImageRelation.TextBeforeImage;

          

                btn.BackColor = backColor;

            
            return btn;


        }

        internal static ButtonX createPanelButton(Color backColor)
        {
            ButtonX btn = new ButtonX();
            btn.BackgroundImageLayout = ImageLayout.Center;
            btn.ColorTable = DevComponents.DotNetBar.eButtonColor.Flat;
            btn.TextAlignment = DevComponents.DotNetBar.eButtonTextAlignment.Center;

          
                btn.BackColor = backColor;



            return btn;


        }








        

        private delegate void delSetPanelImage(Control btn, Image im);

        public static void SetPanelImageThreaded(object oParams)
        {
            object[] parms = (object[])oParams;

            // oParams must be an object[] holding an image id as uint, the target control, and an
            // IExamMassStore, in that order. An id of uint.MaxValue means no image and clears the
            // control.
            uint imId = (uint)parms[0];
            Control btn = (Control)parms[1];
            stores.IExamMassStore store  = ( stores.IExamMassStore) parms[2];
            
            Image image = null;
            if (imId != uint.MaxValue)
            {
                AttachmentItem attSrvr =
                    store.getFileStore().getFileByID(imId);

                if (attSrvr != null)
                {
                    image = attSrvr.getImageObject();
                }
            }
            SetPanelImage(btn, image);
        }


        private static void SetPanelImage(Control sender, Image im)
        {

           

        

            // Store lookups run on a worker thread. Control updates are marshalled back to the UI
            // thread with BeginInvoke, which re-enters this method there and returns at once
            // without waiting.
            if (sender.InvokeRequired)
            {
                sender.BeginInvoke(new delSetPanelImage(SetPanelImage), sender, im);
                return;
            }


            // Only a ButtonX is updated. Any other control type is silently ignored.
            if (sender is ButtonX)
            {
                ButtonX btn = (ButtonX)sender;

                if (im == null)
                {
                    btn.Image = null;
                    // With no image, the button shows the localised "Add Image" prompt in place of
                    // a picture.
                    btn.Text = ClientShell.getLanguagePhrase("Add Image");
               

                }
                else
                {

                    btn.Text = "";
                    btn.Image = im;

                    if (btn.Size.Width > 0 && btn.Size.Height > 0)
                    {

                        // Only images larger than the button are rescaled, and they are stretched
                        // to the button's exact size rather than kept at their aspect ratio. A
                        // button that has not been laid out yet (zero size) keeps the original
                        // image.
                        if (btn.Size.Width < im.Size.Width || btn.Size.Height < im.Size.Height)
                        {

                            btn.Image = new Bitmap(im, btn.Size);

                        }

                    }

                }



                btn.Invalidate();



            }

        }

        private delegate void delSetDisplayImage(Control btn, Image im);

        public static void SetDisplayImageThreaded(object oParams)
        {
            object[] parms = (object[])oParams;

            uint imId = (uint)parms[0];
            Control btn = (Control)parms[1];
            stores.IExamMassStore store = ( stores.IExamMassStore)  parms[2];
            Image image = null;
            if (imId != uint.MaxValue)
            {
                

                    // Like the panel variant, this checks whether the attachment exists
                    // before asking it for an image.
                    AttachmentItem attSrvr = store.getFileStore().getFileByID(imId);
                    if (attSrvr != null)
                        image = attSrvr.getImageObject();
            }
            SetDisplayImage(btn, image);
        }


        private static void SetDisplayImage(Control sender, Image im)
        {




            if (sender.InvokeRequired)
            {
                sender.BeginInvoke(new delSetDisplayImage(SetDisplayImage), sender, im);
                return;
            }


            // Only a CheckBox is updated. Oversized images are scaled down keeping their aspect
            // ratio, and the result is centred as the background.
            if (sender is CheckBox)
            {
                CheckBox btn = (CheckBox)sender;

                if (im == null)

                    btn.BackgroundImage = null;


                else
                {


                    btn.BackgroundImageLayout = ImageLayout.Center;

                    btn.BackgroundImage = im;
                  


                        if (btn.Size.Width > 0 && btn.Size.Height > 0)
                        {

                            if (btn.Size.Width < im.Size.Width || btn.Size.Height < im.Size.Height)
                            {

                                btn.BackgroundImage =
                                    clsUtils.scaleImageDownWtAspectRatio(im, btn.Size);

                            }

                        }
                  

                }

                btn.Invalidate();



            }

        }




        private delegate void delUpdatePicBox(PictureBox pic, Image im,string text, Font ft);




        /// <summary>
        /// sets the picture box image
        /// </summary>
        public static void SetPicBoxImageThreaded(object oParams)
        {


            // oParams must be an object[] holding the image id as uint, the PictureBox, the
            // IExamMassStore, the caption text and the caption Font, in that order.
            object[] parms = (object[])oParams;

            uint imId = (uint)parms[0];
            PictureBox pic = (PictureBox)parms[1];


            stores.IExamMassStore store = ( stores.IExamMassStore)  parms[2];
            AttachmentItem attItem = (imId != uint.MaxValue) ? store.getFileStore().getFileByID(imId) : null;
            Image image  = (attItem != null) ? attItem.getImageObject() : null;
            string text = (string)parms[3];
            Font ft = (Font)parms[4];


            UpdatePicBox(pic, image,text,ft);



        }

        /// <summary>
        /// does the actual work for updating the picturebox
        /// </summary>
        private static void UpdatePicBox(PictureBox pic, Image im ,string text, Font ft)
        {


            if (pic.InvokeRequired)
            {
                pic.BeginInvoke(new delUpdatePicBox(UpdatePicBox), pic, im,text,ft);
                return;
            }


            // The picture is composed in a new bitmap the size of the box: the scaled image at the
            // top-left with the caption drawn over it, wrapped inside the box bounds.
            Image imTemp = new Bitmap(pic.Width, pic.Height);



            using (Graphics g = Graphics.FromImage(imTemp))
            {

                if (im != null)
                    g.DrawImageUnscaled(clsUtils.scaleImageDownWtAspectRatio(im, pic.Size), 0, 0);


                g.DrawString(text, ft, Brushes.DarkBlue, new Rectangle(0, 0, pic.Width, pic.Height));

            }

            pic.Image = imTemp;




        }



        /// <summary>
        /// 
        /// Draws a rectangle with the color corresponding 
        /// to the passed index of color.
        /// </summary>
        /// <param name="iColorIndex">
        ///  index of color corresponding to the static colors list.
        /// </param>
        /// <param name="g">
        /// The graphics object to be drawn on 
        /// </param>
        /// <param name="r">
        /// the rectangle.
        /// </param>
        public static void DrawRectangle(int iColorIndex, Graphics g, Rectangle r)
        {
            Pen p = new Pen(DrawingUtils.getSelectionColors(iColorIndex));
            using (p)
            {
                g.DrawRectangle(p, r);
            }

            
        }


        /// <summary>
        /// 
        /// Draws a rectangle with the passed color.
        /// </summary>
        /// <param name="col">
        ///  the color to draw with.
        /// </param>
        /// <param name="g">
        /// The graphics object to be drawn on 
        /// </param>
        /// <param name="r">
        /// the rectangle.
        /// </param>
        public static void DrawRectangle(Color col, Graphics g, Rectangle r)
        {
            using (Pen p = new Pen(col))
            {
                g.DrawRectangle(p, r);
            }


        }


        /// <summary>
        /// 
        /// Turns the supplied array into a comma separated string.
        /// </summary>
        /// <param name="points">
        /// the points of a rectangle.
        /// </param>
        /// <returns>
        /// A string in the format "x,y,width,height"
        /// exmaple: 3,45,-2,4
        /// </returns>
        public static string ArrayToString<T>(T[] points)
        {

            StringBuilder sb = new StringBuilder();
            foreach (T t in points)
            {

                // Commas go only between elements. An empty array gives an empty string, and each
                // element is written with its default ToString.
                if (sb.Length > 0)
                    sb.Append(',');

                sb.Append(t);

            }

            return sb.ToString();


        }


        /// <summary>
        /// 
        /// creates a region from creating a path in createRoundedRectanglePath
        /// and then creating the region from that path.
        /// </summary>
        /// <param name="Bounds">
        /// the bounds of the rectangle.
        /// </param>
        /// <param name="CornerRadius">
        /// the radius of the corner
        /// </param>
        /// <returns>
        /// the new region.
        /// </returns>
        public static Region CreateRoundedRectangle(Rectangle Bounds, int CornerRadius)
        {


            GraphicsPath path = CreateRoundedRectanglePath(Bounds, CornerRadius);


            return new Region(path);
        }

        /// <summary>
        /// 
        /// Creates a path with rounded corners.
        /// </summary>
        /// <param name="Bounds">
        /// the bounds of the rectangle.
        /// </param>
        /// <param name="CornerRadius">
        /// the radius of the corner
        /// </param>
        /// <returns>
        /// A path based on Bounds which has rounded corners based on 
        /// CornerRadius.
        /// </returns>
        public static GraphicsPath CreateRoundedRectanglePath(Rectangle Bounds, int CornerRadius)
        {
            GraphicsPath path = new GraphicsPath();

            // Each corner arc uses CornerRadius as its full width and height, so the visible
            // rounding radius is half the value passed in. The four arcs are added clockwise
            // starting at the top-left, and CloseAllFigures joins them with straight edges.
            path.AddArc(Bounds.X, Bounds.Y, CornerRadius, CornerRadius, 180, 90);
            path.AddArc(Bounds.X + Bounds.Width - CornerRadius, Bounds.Y, CornerRadius, CornerRadius, 270, 90);
            path.AddArc(Bounds.X + Bounds.Width - CornerRadius, Bounds.Y + Bounds.Height - CornerRadius, CornerRadius, CornerRadius, 0, 90);
            path.AddArc(Bounds.X, Bounds.Y + Bounds.Height - CornerRadius, CornerRadius, CornerRadius, 90, 90);
            path.CloseAllFigures();

            return path;
        }




        public static GraphicsPath CreateButtonPath(Rectangle Bounds, int CornerRadius,bool bCircular)
        {


            GraphicsPath path = new GraphicsPath();
            // A circular button ignores CornerRadius and takes the ellipse inscribed in Bounds.
            if (bCircular)
            {
                path.AddEllipse(Bounds);
            }
            else
            {
                path = CreateRoundedRectanglePath(Bounds, CornerRadius);
            }
            
            return path;

        }



        /// <summary>
        /// 
        /// This method calculates the inverse of a given color.
        /// </summary>
        /// <param name="col">
        /// color to be inverted.
        /// </param>
        /// <returns>
        /// inverted color.
        /// </returns>
        public static Color GetInverseColor(Color col)
        {
            // Alpha is kept, and each colour channel is mirrored within 0 to 255. For example,
            // (10, 200, 255) becomes (245, 55, 0).
            return Color.FromArgb(col.A, (255 - col.R), (255 - col.G),
                (255 - col.B));
        }


        /// <summary>
        /// 
        /// validates the location, if the sender has a parent control.
        /// </summary>
        /// <param name="p">
        /// the point to be checked.
        /// </param>
        /// <param name="sender">
        /// sender who has the parent to be checked with.
        /// </param>
        /// <returns>
        /// the point, with negative coordinates set to 0.
        /// </returns>
       public  static  Point ValidateLocation(Point p, Control sender)
        {
            Control parent = sender.Parent;
            // Clamping only happens when the control has a parent. Coordinates are clamped at 0 on
            // the low side only, with no upper bound.
            if (parent != null)
            {
                if (p.X  <  0)
                    p.X = 0;
                    
                if (p.Y < 0)
                        p.Y = 0;
                    
                
            }
            return p;

        }



        /// <summary>
        /// 
        /// checks the passed rectangle for and intersection with an ItemLocation from a passed list.  
/// if the itemToIgnore is present in the 
/// corresponding rectangle, it is specifically ignored.
        /// </summary>
        public static bool CheckForAnyIntersection(
              Rectangle rectToCheck,  ItemLocation itemToIgnore, List<ItemLocation> toCheckList)
        {


            bool retVal = false;

            // Returns true on the first overlap found. An empty list always gives false.
            foreach (ItemLocation item in toCheckList)
            {
                Rectangle rect = new Rectangle(item.Location, item.Size);


                // Items are excluded by comparing bounds, not by reference. Any item with the same
                // location and size as itemToIgnore is skipped, including a different item stacked
                // exactly on it. itemToIgnore must not be null.
                if (!rect.Equals(new Rectangle(itemToIgnore.Location, itemToIgnore.Size)))
                {
                    if (rectToCheck.IntersectsWith(rect))
                    {
                        retVal = true;
                        break;

                    }
                }
            }

            return retVal;


        }


        /// <summary>
        ///
        /// Corrects the item locations , so that two equally sized items
/// don't coincide in sending and receiving ends. 
/// it adjusts the item location heuristicaly, by searching adjacent (either vertical or horizontal)
/// points for places which can accomodate the item and are not occupied by any other item.
        /// 
        /// </summary>
        public static void CorrectItemLocations(ItemLocation item,  List<ItemLocation> interList ,Size MaxSize)
      {

            bool bAgain = true;


            // Each move restarts the scan over the whole list, because the new position may
            // overlap an item that was already checked. The loop ends when a full pass finds no
            // overlap, or when the fallback position is taken, since that path does not set
            // bAgain.
            while (bAgain)
            {

                bAgain = false;

                Rectangle rect = new Rectangle(item.Location, item.Size);

                foreach (ItemLocation i in interList)
                {

                    // Only the item instance itself is skipped. Another item with the same bounds
                    // is still treated as an obstacle.
                    if (!ReferenceEquals(i, item))
                    {

                        Rectangle rect_i = new Rectangle(i.Location, i.Size);

                        if (rect.IntersectsWith(rect_i))
                        {


                            //try vertical

                            Point p = item.Location;
                            int dX = p.X;

                            // First try placing the item directly below the overlapping item,
                            // keeping its X. This only succeeds if the whole item still fits above
                            // MaxSize.Height.
                            int dY = i.Location.Y + i.Size.Height;


                            if (dY < MaxSize.Height - item.Size.Height)
                            {
                                item.Location = new Point(dX, dY);
                                bAgain = true;
                                break;


                            }



                            // Otherwise try the top row, directly to the right of the overlapping
                            // item, if the whole item still fits inside MaxSize.Width.
                            dY = 0;
                            dX = i.Location.X + i.Size.Width;

                            if (dX < MaxSize.Width - item.Size.Width)
                            {

                                item.Location = new Point(dX, dY);
                                bAgain = true;
                                break;


                            }


                            //fall back to X = 0 and MaxSize.Height
                            item.Location = new Point(0, MaxSize.Height);




                            break;

                        }

                    }

                }

            }



        }







        /// <summary>
        /// re sizes all items for being able to accomodate text and image.
        /// the items of checkList all get the size of the largest of them.
        /// </summary>
        public static void CorrectSizes(List<ItemLocation> checkList, List<ItemLocation> storyboard,Font ft)
        {


            if (checkList != null)
            {

                //get out max Rectangle size
                Size SzL = StaticValues.ItemMinSize;

                foreach (ItemLocation item in checkList)
                {

                    correctMySize(item,ft);

                    if (item.Width > SzL.Width)
                        SzL.Width = item.Width;
                    if (item.Height > SzL.Height)
                        SzL.Height = item.Height;
                }
   

                foreach (ItemLocation item in checkList)
                {

                    item.Size = SzL;
                }


            }

            //re size all for the master answer screen

            if (storyboard != null)
            {
                foreach (ItemLocation item in storyboard)
                {

                    correctMySize(item,ft);
                }
            }
        }

        /// <summary>
        /// 
        /// Corrects the size of the passed item 
        /// whcih the bounds of it's image
        /// </summary>
        private static void correctMySize(ItemLocation item,Font ft)
        {
        

            // Sizing restarts from the minimum on every call, so repeated calls never grow an item
            // beyond what its content needs.
            item.Size = StaticValues.ItemMinSize;

            if (item.ImageID != uint.MaxValue)
            {
                // An image larger than the minimum sets that dimension to the image size plus 2
                // pixels. uint.MaxValue in ImageID means the item has no image.
                Size szImage = Size.Ceiling((item.getImage().Size));

                int dWidth = (szImage.Width <= item.Width) ? item.Width : (szImage.Width+2);
                int dHeight = (szImage.Height <= item.Height) ? item.Height : (szImage.Height+2);


                item.Size = new Size(dWidth, dHeight);

            }

            if (!string.IsNullOrEmpty(item.Text))
            {

                // A throwaway Panel supplies a Graphics just for measuring. The extra "o" and the
                // 4 and 8 pixel pads leave room around the text. Text can only widen or heighten
                // the size already set for the image.
                Graphics g = (new Panel()).CreateGraphics();

                using (g)
                {

                    SizeF sz = g.MeasureString(item.Text + "o", ft);

                    sz.Width += 4;
                    sz.Height += 8;

                    if (item.Width < sz.Width)
                        item.Size = new Size((int)sz.Width, item.Height);
                    if (item.Height < sz.Height)
                        item.Size = new Size(item.Width, (int)sz.Height);
                }
            }
        }




        /// <summary>
        /// returns the time Span as a string of the format HH:MM:SS
        /// </summary>
        public static string GetFormattedTimeSpanString(TimeSpan sp)
        {

            // The output only gets a days prefix when the span is at least one day long. Hours are
            // then 0 to 23, so 1 day 2.5 hours prints "1 days 02:30:00". Negative spans give
            // negative parts.
            if (sp.Days > 0)
            {
                return string.Format("{0} days {1}:{2}:{3}", sp.Days.ToString(), sp.Hours.ToString("D2"), sp.Minutes.ToString("D2"), sp.Seconds.ToString("D2"));
            }
            else
            {
                return string.Format("{0}:{1}:{2}", sp.Hours.ToString("D2"), sp.Minutes.ToString("D2"), sp.Seconds.ToString("D2"));
            }



        }


   
            


        /// <summary>
        /// gets the path to a spatial shape ,for those items that don't belong 
        /// either to the Image or to other hot-spot items
        /// </summary>
        public static GraphicsPath getPathForIcon(IconType dir, Rectangle Position)
        {


            GraphicsPath pathDir = new GraphicsPath();
            switch (dir)
            {
                case IconType.PointUP:
                    pathDir.AddPolygon(new PointF[] {
                        new PointF(Position.Left + 2, Position.Top + ((Position.Height * 5) / 6)),
                        new PointF(Position.Left + Position.Width - 2, Position.Top + ((Position.Height * 5) / 6)),
                        new PointF(Position.Left + Position.Width / 2, Position.Top + Position.Height / 6)
                    });
         

                    break;
                case IconType.PointDOWN:
                    pathDir.AddPolygon(new PointF[] {
                        new PointF(Position.Left + 2, Position.Top + Position.Height / 6),
                        new PointF(Position.Left + Position.Width - 2, Position.Top + Position.Height / 6),
                        new PointF(Position.Left + Position.Width / 2, Position.Top + ((5 * Position.Height) / 6))
                    });
                  

                    break;
                case IconType.PointLEFT:
                    pathDir.AddPolygon(new PointF[] {
                        new PointF(Position.Left + ((5 * Position.Width) / 6), Position.Top + 2),
                        new PointF(Position.Left + ((5 * Position.Width) / 6), Position.Top + Position.Height - 2),
                         new PointF(Position.Left + Position.Width / 6, Position.Top + Position.Height / 2)
                    });
           

                    break;

                case IconType.PointRIGHT:
                    pathDir.AddPolygon(new PointF[] {
                        new PointF(Position.Left + Position.Width / 6, Position.Top + 2),
                        new PointF(Position.Left + Position.Width / 6, Position.Top + Position.Height - 2),
                        new PointF(Position.Left + ((5 * Position.Width) / 6), Position.Top + Position.Height / 2)
                    });
               

                    break;
                case IconType.Tick:
                 float   h_inc = Position.Height / 12;
                 float w_inc = Position.Width / 12;
                    pathDir.AddPolygon(new PointF[] {
			        new PointF(w_inc * 4, h_inc * 6),new PointF(w_inc * 4, h_inc * 10),
			        new PointF(w_inc * 5,h_inc * 10),new PointF(w_inc * 10, h_inc * 5),
			        new PointF(w_inc * 9,h_inc * 4),new PointF(w_inc * 5, h_inc * 8),
			        new PointF(w_inc * 5, h_inc * 6)
		        });
       

                    break;

                case IconType.Video:
                    float h_inc_ = Position.Height / 16;
                    float w_inc_ = Position.Width / 16;
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 4, h_inc_ * 3, w_inc_ * 1, h_inc_ + 1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 4, h_inc_ * 6, w_inc_ * 1, h_inc_ + 1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 4, h_inc_ * 9, w_inc_ * 1, h_inc_ + 1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 4, h_inc_ * 12, w_inc_ * 1, h_inc_ + 1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 4, h_inc_ * 15, w_inc_ * 1, h_inc_ + 1));

                    pathDir.AddRectangle(new RectangleF(w_inc_ * 15, h_inc_ * 3, w_inc_ * 1, h_inc_+1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 15, h_inc_ * 6, w_inc_ * 1, h_inc_+1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 15, h_inc_ * 9, w_inc_ * 1, h_inc_+1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 15, h_inc_ * 12, w_inc_ * 1, h_inc_+1));
                    pathDir.AddRectangle(new RectangleF(w_inc_ * 15, h_inc_ * 15, w_inc_ * 1, h_inc_ + 1));
                

                    pathDir.AddPolygon(new PointF[] {
			        new PointF(w_inc_ * 6, h_inc_ * 4),
			        new PointF(w_inc_ * 15,h_inc_* 9),
			        new PointF(w_inc_ * 6,h_inc_* 14)
		        });
            
                    break;

                case IconType.Audio:

                    h_inc_ = Position.Height / 16;
                    w_inc_ = Position.Width / 16;
                    pathDir.AddPolygon(new PointF[] {
			        new PointF(w_inc_*6, h_inc_*6),new PointF(w_inc_*8, h_inc_*6),
			        new PointF(w_inc_*12,h_inc_*3),new PointF(w_inc_*12, h_inc_*15),
			        new PointF(w_inc_*8,h_inc_*12),new PointF(w_inc_*6,h_inc_*12)
		        });
  


                    break;

                case IconType.File:

                    h_inc_ = Position.Height / 16;
                    w_inc_ = Position.Width / 16;
                    pathDir.AddPolygon(new PointF[] {
			        new PointF(w_inc_*3, h_inc_*4),new PointF(w_inc_*6, h_inc_*4),
			        new PointF(w_inc_*8,h_inc_*6),new PointF(w_inc_*16, h_inc_*6),
			        new PointF(w_inc_*16,h_inc_*13),new PointF(w_inc_*3,h_inc_*13)
		        });
   

                    break;

            }


            return pathDir;
        }





        /// <summary>
        /// 
        /// Draws the passes text on the Graphics object within the passed rectangle.
        /// </summary>
        /// <param name="rect">
        /// the bound rectangle.
        /// </param>
        /// <param name="g">
        /// the Graphics object to perform the drawing on.
        /// </param>
        /// <param name="sz">
        /// the string to perform drawing on
        /// </param>
        /// <param name="font">
        /// the font with which to draw on.
        /// </param>
        /// <param name="align">
        /// the content alignment in the rectangle.
        /// </param>
        /// <param name="ForeColor">
        /// the color to draw with.
        /// </param>
        public static void DrawText(Rectangle rect, Graphics g, string sz, Font font, ContentAlignment align, Color ForeColor)
        {


            // Text is drawn into an off-screen bitmap made compatible with g, then copied onto g
            // at 0,0 rather than at rect's location. Callers therefore get the text at the
            // top-left of g, with the bitmap's size taken from rect.
            using (Bitmap bmp = new Bitmap(rect.Width, rect.Height, g))
            {

                using (Graphics b_g = Graphics.FromImage(bmp))
                {

                    StringFormat stringFormat = StringFormat.GenericTypographic;
                    float dpi = g.DpiY;
                    SizeF sx = b_g.MeasureString(sz, font);
                    int dWidth = ((int)sx.Width + 4);

                    // The text box is centred horizontally inside the bitmap. For example, with
                    // rect.Width 200 and measured width 96, dWidth is 100 and the box starts at x
                    // = 50. The y value is taken from rect.Y unchanged.
                    Rectangle rect1 = new Rectangle((rect.Width / 2)
                                        - (dWidth / 2), rect.Y, dWidth, rect.Height);

                    using (GraphicsPath stringPath = GetStringPath(sz, dpi, rect1, font, stringFormat))
                    {

                        b_g.SmoothingMode = SmoothingMode.AntiAlias;


                        using (Brush _fore = new SolidBrush(ForeColor))
                        {
                            // The path is filled first and outlined second, so the black outline
                            // stays on top of the fill.
                            b_g.FillPath(_fore, stringPath);

                            b_g.DrawPath(Pens.Black, stringPath);
                        }
                    }


                }

                g.DrawImage(bmp, 0, 0);

            }




        }



        /// <summary>
        /// draws the background for any button with the passed parameters
        /// </summary>
        public static void Drawbck(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {

            // Theme.circular picks the fill style. A circular theme gets a radial gradient from
            // the centre colour out to the edge colour, and any other theme gets a vertical
            // top-to-bottom gradient across the path bounds.
            if (Theme.circular)
            {
                DrawbckEllipse(g, colForegrnd, colBackgrnd, path);
            }
            else
            {
                DrawbckRect(g, colForegrnd, colBackgrnd, path);
            }
            
            
           


        }

        
        private static void DrawbckEllipse(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {


            using (PathGradientBrush br = new PathGradientBrush(path))
            {
                br.CenterColor = colForegrnd;
                br.SurroundColors = new Color[] { colBackgrnd };
                g.FillPath(br, path);

            }



        }

      
        private static void DrawbckRect(Graphics g, Color colForegrnd, Color colBackgrnd, GraphicsPath path)
        {

            using (LinearGradientBrush br = new LinearGradientBrush(path.GetBounds(), colForegrnd, colBackgrnd, LinearGradientMode.Vertical))
            {

                g.FillPath(br, path);
            }


        }


        /// <summary>
        /// 
        /// Gets the graphics path of the rectangle based on the argumants from the Draw.
        /// </summary>
        /// <param name="s">
        /// the string to draw.
        /// In our case the the time difference.
        /// </param>
        /// <param name="dpi">
        /// the dpi
        /// </param>
        /// <param name="rect">
        /// boudnind box.
        /// </param>
        /// <param name="font">
        /// The font
        /// </param>
        /// <param name="format">
        /// the string format
        /// </param>
        /// <returns>
        /// the graphics path.
        /// </returns>
        private static GraphicsPath GetStringPath(string s, float dpi, RectangleF rect,Font font, StringFormat format)
        {

            GraphicsPath stringPath = new GraphicsPath();
            // The em size passed to AddString is derived from the target's vertical DPI and the
            // font's point size, so the outline scales with the display rather than with the
            // font's own unit.
            float emSize = ((dpi * font.SizeInPoints) / 73.0f);

            // adding extra space
            stringPath.AddString(string.Format("{0} ",s), font.FontFamily, (int)font.Style, emSize, rect, format);


            return stringPath;
        }



        /// <summary>
        /// 
        /// Gets the font object from the name
        /// passed ,of the font we identified as appropriate default
        /// and a size 
        /// </summary>
        /// <param name="fontFamilyName">
        /// name of the font we identified as default for general comfort .
        /// </param>
        /// <param name="fSize">
        /// size of the font.
        /// </param>
        /// <returns>
        /// the corresponding font object recognized by the GDI+ if found.
        /// otherwise , a font of the system default font family
        /// and size equal to the second argument.
        /// </returns>
        public static Font getFontFromNameAndSize(string fontFamilyName , float fSize)
        {

            
            InstalledFontCollection fonts = new InstalledFontCollection();
            FontFamily[] families = fonts.Families;

            // The family name must match exactly, including case. If it is not installed, the
            // system default family is used at the requested size.
            foreach (FontFamily fontFamily in families)
            {

                if (fontFamily.Name == fontFamilyName)
                {
                    Font f = new Font(fontFamily.Name, fSize);
                    return f;

                }

            }

            return new Font(SystemFonts.DefaultFont.FontFamily, fSize);

        }





        public static SizeF MeasureDisplayStringWidth(Graphics graphics, string text, Font font, int iWidth, int iHeight)
        {
            StringFormat format = new StringFormat();
            RectangleF rect = new RectangleF(0, 0, iWidth, iHeight);
            // The whole text is measured as one character range laid out within iWidth by iHeight.
            // An empty result gives SizeF.Empty.
            CharacterRange[] ranges = { new CharacterRange(0, text.Length) };
            Region[] regions = new Region[1];

            format.SetMeasurableCharacterRanges(ranges);

            regions = graphics.MeasureCharacterRanges(text, font, rect, format);

            if (regions != null && regions.Length > 0)
            {

                rect = regions[0].GetBounds(graphics);
                rect.Inflate(rect.X, rect.Y);

                return rect.Size;
            }
            else
                return SizeF.Empty;
            
        }


        /// <summary>
        /// selects all the textbox contents when ctrl-A is pressed
        /// </summary>
        /// <param name="sender">
        /// textbox to select all the contents of
        /// </param>
        internal static void handleCmdKeys(object sender, KeyEventArgs e)
        {
            if (e.Control && e.KeyCode == Keys.A)
            {

                // Ctrl+A is only handled for TextBox senders. Other controls are left alone.
                if (sender is TextBox)
                {
                    TextBox txt = (TextBox)sender;

                    txt.SelectAll();

                }

            }

        
            
		}






        /// <summary>Give the user choices: run or save file
		/// </summary>
		internal static void RunOrSaveFile(IWin32Window ctrl, AttachmentItem attachment)
        {

            switch (MessageBox2Btns.Show(ctrl, ClientShell.getLanguagePhrase("Do you want to Open Or Save the File?"), "Taltetra - " + ClientShell.getLanguagePhrase("Open / Save"),
                 ClientShell.getLanguagePhrase("Open"), ClientShell.getLanguagePhrase("Save"), true))
            {

                case MessageResult.Btn1:

                    // The file is written while impersonating, and the impersonation is undone
                    // before launching. The launch goes through the shell's "User_Run" action and
                    // only happens when a path was returned.
                    object token = ClientShell.imperosonateIfneeded();
                    string tempPth = null;


                    try
                    {
                        // Opened attachments are saved under a TaltetraDownloads folder inside the
                        // user's Personal folder.
                        tempPth = System.IO.Path.Combine(Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), "TaltetraDownloads") + System.IO.Path.DirectorySeparatorChar;

                        tempPth = attachment.saveRawFileTo(tempPth);

                    }
                    finally { ClientShell.unimperosonateIfneeded(token); }

                    if (tempPth != null)
                        ClientShell.getCurClientShell().Impersonate("User_Run", tempPth);

                    break;


                case MessageResult.Btn2:





                    string ext = System.IO.Path.GetExtension(attachment.FileName);

                    //this is a fine example of where impersonation is needed for all processes involved
                    token = ClientShell.imperosonateIfneeded();
                    try
                    {

                    // The save dialog filter is limited to the attachment's own extension. A
                    // cancelled dialog returns null and nothing is written.
                    string filPath = DrawingUtils.saveFile("*" + ext + "|" + "*" + ext, attachment.FileName);


                    if (filPath != null)
                    {

                        try
                        {

                            attachment.saveRawFileTo(filPath);

                        }
                        catch (Exception e)
                        {

                            // A failed save is logged and reported to the user, and the
                            // impersonation is still released by the outer finally.
                            Log.LogMessage("exam.client.attachmentcontrol", LogLevel.UI, "attached file could not be saved ex={0}" + e.ToString());
                            MessageBoxEx.Show(ctrl, ClientShell.getLanguagePhrase("There was an Error Copying the file to your location") + filPath, "Taltetra - " + ClientShell.getLanguagePhrase("Error"));

                        }

                    }
                }
                    finally { ClientShell.unimperosonateIfneeded(token); }


                    break;


            }





        }



       

        public static string openFile(string filter, ClientShell _shell)
        {

            // When a shell is supplied, opening is delegated to its "User_Open" action and no
            // local dialog is shown.
            if (_shell != null)
            {

                return (string)_shell.Impersonate("User_Open", filter); ;

            }

            OpenFileDialog dlg = new OpenFileDialog();

            dlg.Title = "Taltetra - " + ClientShell.getLanguagePhrase("Open");

            dlg.Filter = filter;

            DialogResult res = dlg.ShowDialog();

            if (res == DialogResult.OK)
            {

                return dlg.FileName;
            }

            return null;



        }

        public static string saveFile(string filter,string initFilePath)
        {

            SaveFileDialog dlg = new SaveFileDialog();


            dlg.Title = "Taltetra - " + ClientShell.getLanguagePhrase("Save");
            dlg.Filter = filter;
            // The dialog requires an existing folder and asks before overwriting. The suggested
            // name and starting folder both come from initFilePath.
            dlg.CheckPathExists = true;
            dlg.OverwritePrompt = true;
            dlg.ValidateNames = true;
            dlg.FileName = Path.GetFileName(initFilePath);
            dlg.InitialDirectory = Path.GetDirectoryName(initFilePath);


            DialogResult res = dlg.ShowDialog();


            if (res == DialogResult.OK)
            {

                return dlg.FileName;
            }

            return null;

        }



        /// <summary>
        /// resizes Image im to size
        /// </summary>
        internal static Image resizeImage(Image im, Size size)
        {


            // A negative target size returns the original image unchanged. Otherwise a new bitmap
            // is drawn, stretched to exactly the requested size.
            if (size.Width < 0 || size.Height < 0)
                return im;


            Image tempIm = new Bitmap(size.Width, size.Height);



            using (Graphics g = Graphics.FromImage(tempIm))
            {


                g.DrawImage(im, 0, 0, size.Width, size.Height);
            }



            return tempIm;
        }


    }
}
