/*
 * Paints an Office 2010 style range slider with two thumbs onto the Graphics in the event
 * arguments. Paint gets a color table from GetColorTable and then draws in a fixed order: the
 * track line, the band between the thumbs, the tick marks, and last the two thumbs, so later parts
 * cover earlier ones. Rectangles read from the slider item are relative to the item and are
 * shifted by its Bounds.Location before drawing. Within this class the tick helpers and the two
 * thumb-path builders are called only from Paint. The ColorTable must be set before painting,
 * because GetColorTable reads it on every path.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;
using DevComponents.DotNetBar;
using System.Drawing.Design;

namespace DevComponents.DotNetBar.Rendering
{
    /// <summary>
    /// Provides the advanced customized rendering for RangeSlider items in the Office 2010 style.
    /// </summary>
    internal class RangeSliderRendererOffice2010 : RangeSliderRenderer, IOffice2007Renderer
    {
        /// <summary>
        /// Shared theme table that GetColorTable resolves from. Paint writes LinearGradientAngle
        /// into the blend tables it gets from here on every call, so those angles stay changed in
        /// the shared table after painting.
        /// </summary>
        private Office2007ColorTable _ColorTable;

        public Office2007ColorTable ColorTable
        {
            get { return _ColorTable; }
            set { _ColorTable = value; }
        }

        /// <summary>
        /// The track and band are only drawn when RangeLineHeight is positive, and tick marks only
        /// when they are visible and have a color. The thumbs are always drawn once a color table
        /// is found, and they are drawn last so their edges cover the ends of the band.
        /// </summary>
        public override void Paint(RangeSliderItemRendererEventArgs e)
        {
            RangeSliderItem sliderItem = e.SliderItem;
            ItemPaintArgs paintArgs = e.PaintArgs;
            Graphics graphics = e.Graphics;
            // A null table is not an error: the whole item is filled gray and nothing else is
            // drawn.
            Office2010RangeSliderColorTable colorTable = this.GetColorTable(sliderItem, paintArgs.ContainerControl);
            eOrientation orientation = sliderItem.SliderOrientation;
            RangeValue value = sliderItem.GetCurrentRangeValue();
            // These are the bounds of the current selected range. The tick loops step across this
            // span, so the tick spacing follows them.
            int minimum = value.Min;
            int maximum = value.Max;
            sliderItem.IsVertical();

            if (colorTable == null)
            {
                graphics.FillRectangle(Brushes.Gray, sliderItem.Bounds);
                return;
            }
            
            #region Range Control

            // A zero or negative RangeLineHeight skips both the track and the colored band between
            // the thumbs.
            if (sliderItem.RangeLineHeight > 0)
            {
                Rectangle rLine;

                if (sliderItem.SliderOrientation == eOrientation.Horizontal)
                {
                    // The track runs the full width of the tick area and is centered vertically on
                    // the min thumb, one pixel lower. Example: thumb Y 4, thumb height 20, line
                    // height 4 gives Y = 4 + (20 - 4) / 2 + 1 = 13.
                    rLine = new Rectangle(
                        sliderItem.TicksBounds.X,
                        sliderItem.RangeButtonMinBounds.Y + 
                        (sliderItem.RangeButtonMinBounds.Height - sliderItem.RangeLineHeight) / 2 + 1,
                    sliderItem.TicksBounds.Width,
                    sliderItem.RangeLineHeight);
                }
                else
                {
                    // In vertical orientation RangeLineHeight is the track's width. The track is
                    // centered horizontally on the min thumb with no extra pixel and spans the
                    // tick area's height.
                    rLine = new Rectangle(
                        sliderItem.RangeButtonMinBounds.X + 
                        (sliderItem.RangeButtonMinBounds.Width - sliderItem.RangeLineHeight) / 2,
                    sliderItem.TicksBounds.Y,
                    sliderItem.RangeLineHeight,
                    sliderItem.TicksBounds.Height);
                }

                if (colorTable.RangeBackground != null)
                {
                    // Fill line background
                    colorTable.RangeBackground.LinearGradientAngle = sliderItem.SliderOrientation != eOrientation.Horizontal ? 180 : 90;
                    // The fill is one pixel shorter than the outline. The height is restored
                    // before DrawRoundedRectangle so the border encloses the filled area.
                    Rectangle r = rLine;
                    r.Offset(sliderItem.Bounds.Location);
                    r.Height -= 1;
                    using (Brush br = DisplayHelp.CreateBrush(r, colorTable.RangeBackground))
                        DisplayHelp.FillRoundedRectangle(graphics, br, r, colorTable.RangeCornerRadius);
                    r.Height += 1;
                    if (!colorTable.RangeLineColor.IsEmpty)
                    {
                        DisplayHelp.DrawRoundedRectangle(graphics, colorTable.RangeLineColor, r,
                                                                   colorTable.RangeCornerRadius);
                    }
                }

                // rLine is reused here. It keeps the track's thickness but its extent is narrowed
                // to the gap between the thumbs. Example: min thumb right edge 40 and max thumb X
                // 100 give a band from X 40 that is 60 wide.
                if (colorTable.RangeValueBackground != null)
                {
                    // Fill colored range level
                    if (sliderItem.SliderOrientation == eOrientation.Horizontal)
                    {
                        rLine.X = sliderItem.RangeButtonMinBounds.Right;
                        rLine.Width = sliderItem.RangeButtonMaxBounds.X - sliderItem.RangeButtonMinBounds.Right;
                    }
                    else
                    {
                        rLine.Y = sliderItem.RangeButtonMinBounds.Bottom;
                        rLine.Height = sliderItem.RangeButtonMaxBounds.Y - sliderItem.RangeButtonMinBounds.Bottom;
                    }

                    Rectangle rValueLine = rLine;
                    rValueLine.Offset(sliderItem.Bounds.Location);

                    // The band gradient uses 90 degrees when horizontal and 180 when vertical, the
                    // same as the track.
                    colorTable.RangeValueBackground.LinearGradientAngle = sliderItem.SliderOrientation != eOrientation.Horizontal ? 180 : 90;
                    rValueLine.Height--;
                    // A non-empty RangeValueColor on the item replaces the table gradient with a
                    // solid fill.
                    if (sliderItem.RangeValueColor.IsEmpty)
                    {
                        using (Brush br = DisplayHelp.CreateBrush(rValueLine, colorTable.RangeValueBackground))
                            graphics.FillRectangle(br, rValueLine);
                    }
                    else
                    {
                        using (Brush valueBrush = new SolidBrush(sliderItem.RangeValueColor))
                            graphics.FillRectangle(valueBrush, rValueLine);
                    }
                    rValueLine.Height++;
                    
                    // Only the two long sides of the band get a line: top and bottom when
                    // horizontal, left and right when vertical. The ends stay open because the
                    // thumbs cover them.
                    if (!colorTable.RangeValueLineColor.IsEmpty)
                    {
                        using (Pen linePen = new Pen(colorTable.RangeValueLineColor))
                        {
                            if (sliderItem.SliderOrientation==eOrientation.Horizontal)
                            {
                                graphics.DrawLine(linePen, rValueLine.X, rValueLine.Y, rValueLine.Right, rValueLine.Y);
                                graphics.DrawLine(linePen, rValueLine.X, rValueLine.Bottom - 1, rValueLine.Right, rValueLine.Bottom - 1);
                            }
                            else
                            {
                                graphics.DrawLine(linePen, rValueLine.X, rValueLine.Y, rValueLine.X, rValueLine.Bottom);
                                graphics.DrawLine(linePen, rValueLine.Right - 1, rValueLine.Y, rValueLine.Right - 1, rValueLine.Bottom);
                            }
                        }
                    }
                }
            }
            
            #endregion

            #region Tick Marks

            // TicksBounds2 is a second, optional tick area. When it is not empty, the same ticks
            // are drawn there as well, using the same range and step.
            if (sliderItem.TicksVisible && !colorTable.TickLineColor.IsEmpty)
            {
                Rectangle rTick = sliderItem.TicksBounds;
                rTick.Offset(sliderItem.Bounds.Location);
                int step = sliderItem.TicksStep;
                if (orientation == eOrientation.Horizontal)
                {
                    OffsetTickMarkGripHorizontal(graphics, colorTable, minimum, maximum, rTick, step);
                    if (!sliderItem.TicksBounds2.IsEmpty)
                    {
                        rTick = sliderItem.TicksBounds2;
                        rTick.Offset(sliderItem.Bounds.Location);
                        OffsetTickMarkGripHorizontal(graphics, colorTable, minimum, maximum, rTick, step);
                    }
                }
                else
                {
                    OffsetTickMarkGripVertical(graphics, colorTable, minimum, maximum, rTick, step);
                    if (!sliderItem.TicksBounds2.IsEmpty)
                    {
                        rTick = sliderItem.TicksBounds2;
                        rTick.Offset(sliderItem.Bounds.Location);
                        OffsetTickMarkGripVertical(graphics, colorTable, minimum, maximum, rTick, step);
                    }
                }
            }

            #endregion

            // This clears any clipping region on the Graphics, so the thumbs are drawn without a
            // clip.
            graphics.ResetClip();

            #region Left Thumb Painting

            // A supplied image replaces the drawn thumb entirely and is stretched to the thumb
            // bounds. No state-based colors are used in that case.
            if (sliderItem.MinRangeSliderImage != null)
            {
                Rectangle r = sliderItem.RangeButtonMinBounds;
                r.Offset(sliderItem.Bounds.Location);

                graphics.DrawImage(sliderItem.MinRangeSliderImage, r);
            }
            else
            {
                // The state colors take precedence in this order: Disabled, then Pressed, then
                // MouseOver. Each one is used only when its set is non-null; otherwise the Default
                // set is kept.
                Office2010RangeChangePartColorTable colorSet = colorTable.MinRangeSlider.Default;
                if (!sliderItem.GetEnabled() && colorTable.MinRangeSlider.Disabled != null)
                    colorSet = colorTable.MinRangeSlider.Disabled;
                else if (sliderItem.MouseDownPart == eRangeSliderPart.MinRangeSlider && colorTable.MinRangeSlider.Pressed != null)
                    colorSet = colorTable.MinRangeSlider.Pressed;
                else if (sliderItem.MouseOverPart == eRangeSliderPart.MinRangeSlider && colorTable.MinRangeSlider.MouseOver != null)
                    colorSet = colorTable.MinRangeSlider.MouseOver;

                // Thumbs use 90 degrees when horizontal and 0 when vertical, unlike the track's
                // 180 for vertical.
                if (colorSet.Background != null)
                    colorSet.Background.LinearGradientAngle = sliderItem.SliderOrientation != eOrientation.Horizontal ? 0 : 90;

                Rectangle r = sliderItem.RangeButtonMinBounds;
                r.Offset(sliderItem.Bounds.Location);

                // The min thumb's shape comes from GetThumbPath. The max thumb uses the mirrored
                // GetThumbPath2, so each thumb's outer corner is the one that gets cut.
                using (GraphicsPath thumbPath = GetThumbPath(r, sliderItem.TicksPosition, sliderItem.SliderOrientation))
                {
                    // Draw background color
                    using (Brush btnBrush = DisplayHelp.CreateBrush(r, colorSet.Background))
                        graphics.FillPath(btnBrush, thumbPath);

                    // Border
                    if (!colorSet.BorderLightColor.IsEmpty)
                    {
                        // The light inner border is built from a new path on bounds shrunk by one
                        // pixel on every side. The outer BorderColor stroke is drawn afterwards on
                        // the original path, so it sits on top.
                        r.Inflate(-1, -1);

                        using (GraphicsPath borderPath = GetThumbPath(r, sliderItem.TicksPosition, sliderItem.SliderOrientation))
                        {
                            using (Pen borderPen = new Pen(colorSet.BorderLightColor, 1f))
                                graphics.DrawPath(borderPen, borderPath);
                        }
                    }

                    if (!colorSet.BorderColor.IsEmpty)
                    {
                        // Use border around
                        using (Pen borderPen = new Pen(colorSet.BorderColor, 1f))
                            graphics.DrawPath(borderPen, thumbPath);
                    }
                }
            }
            #endregion

            #region Right Thumb Painting

            // This mirrors the min thumb block, using the max thumb's bounds, images, state colors
            // and GetThumbPath2.
            if (sliderItem.MaxRangeSliderImage != null)
            {
                Rectangle r = sliderItem.RangeButtonMaxBounds;
                r.Offset(sliderItem.Bounds.Location);

                graphics.DrawImage(sliderItem.MaxRangeSliderImage, r);
            }
            else
            {
                Office2010RangeChangePartColorTable colorSet = colorTable.MaxRangeSlider.Default;
                if (!sliderItem.GetEnabled() && colorTable.MaxRangeSlider.Disabled != null)
                    colorSet = colorTable.MaxRangeSlider.Disabled;
                else if (sliderItem.MouseDownPart == eRangeSliderPart.MaxRangeSlider && colorTable.MaxRangeSlider.Pressed != null)
                    colorSet = colorTable.MaxRangeSlider.Pressed;
                else if (sliderItem.MouseOverPart == eRangeSliderPart.MaxRangeSlider && colorTable.MaxRangeSlider.MouseOver != null)
                    colorSet = colorTable.MaxRangeSlider.MouseOver;

                if (colorSet.Background != null)
                    colorSet.Background.LinearGradientAngle = sliderItem.SliderOrientation != eOrientation.Horizontal ? 0 : 90;

                Rectangle r = sliderItem.RangeButtonMaxBounds;
                r.Offset(sliderItem.Bounds.Location);

                using (GraphicsPath thumbPath = GetThumbPath2(r, sliderItem.TicksPosition, sliderItem.SliderOrientation))
                {
                    // Draw background color
                    using (Brush btnBrush = DisplayHelp.CreateBrush(r, colorSet.Background))
                        graphics.FillPath(btnBrush, thumbPath);

                    // Border
                    if (!colorSet.BorderLightColor.IsEmpty)
                    {
                        r.Inflate(-1, -1);

                        using (GraphicsPath borderPath = GetThumbPath2(r, sliderItem.TicksPosition, sliderItem.SliderOrientation))
                        {
                            using (Pen borderPen = new Pen(colorSet.BorderLightColor, 1f))
                                graphics.DrawPath(borderPen, borderPath);
                        }
                    }

                    if (!colorSet.BorderColor.IsEmpty)
                    {
                        // Use border around
                        using (Pen borderPen = new Pen(colorSet.BorderColor, 1f))
                            graphics.DrawPath(borderPen, thumbPath);
                    }
                }
            }

            #endregion

        }

        #region Internal Implementation
        /// <summary>
        /// Smoothing is switched off so the one-pixel tick lines land on whole pixels, and the
        /// previous mode is restored at the end. If the number of ticks would exceed half the width
        /// in pixels, the step is raised. Example: width 100, range 0 to 500, step 1 gives 50 &lt;
        /// 500, so step = max(2, ceil(500 / 50.0)) = 10.
        /// </summary>
        private static void OffsetTickMarkGripHorizontal(Graphics graphics, Office2010RangeSliderColorTable colorTable, int minimum, int maximum, Rectangle bounds, int step)
        {
            SmoothingMode oldMode = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.None;

            // If the number of ticks is more than the number of pixels in the area, make the ticks wider.
            if (bounds.Width / 2 < Math.Abs(maximum - minimum) / step)
                step = (int)Math.Max(2.0, Math.Ceiling(Math.Abs(maximum - minimum) / ((float)bounds.Width / 2)));

            // The spacing between ticks is truncated to whole pixels.
            int spacing = (int)RangeSliderItem.MeasureStepWidth(bounds.Width, minimum, maximum, step);

            int offsetx = bounds.X;

            using (Pen pen = new Pen(colorTable.TickLineColor))
            {
                // Each value incr
                for (int i = minimum; i <= maximum; i += step)
                {
                    graphics.DrawLine(pen, offsetx, bounds.Y, offsetx, bounds.Bottom - 1);
                    offsetx += spacing;
                }
            }

            graphics.SmoothingMode = oldMode;
        }

        /// <summary>
        /// This is the vertical counterpart of the horizontal method, drawing horizontal tick lines
        /// down the height. The step is raised using integer division with no ceiling. Example:
        /// height 100, range 0 to 520 gives 520 / 50 = 10, where the horizontal method would give
        /// 11.
        /// </summary>
        private static void OffsetTickMarkGripVertical(Graphics graphics, Office2010RangeSliderColorTable colorTable,
            int minimum, int maximum, Rectangle bounds, int step)
        {
            SmoothingMode oldMode = graphics.SmoothingMode;
            graphics.SmoothingMode = SmoothingMode.None;

            // If the number of ticks is more than the number of pixels in the area, make the ticks wider.
            if (bounds.Height / 2 < Math.Abs(maximum - minimum) / step)
                step = Math.Max(2, Math.Abs(maximum - minimum) / (bounds.Height / 2));

            int offsety = bounds.Y;
            int spacing = (int)RangeSliderItem.MeasureStepWidth(bounds.Height, minimum, maximum, step);

            using (Pen pen = new Pen(colorTable.TickLineColor))
            {
                // Each value incr
                for (int i = minimum; i <= maximum; i += step)
                {
                    graphics.DrawLine(pen, bounds.X, offsety, bounds.Right - 1, offsety);
                    offsety += spacing;
                }
            }

            graphics.SmoothingMode = oldMode;
        }

        /// <summary>
        /// Builds the min thumb's outline. The caller disposes the returned path. For ticks at Top
        /// or Bottom, three edges are added and CloseAllFigures draws a 45-degree diagonal that
        /// cuts the outer corner on the tick side. Any other tick position gives a plain rectangle.
        /// </summary>
        private GraphicsPath GetThumbPath(Rectangle bounds, eTicksPosition ticksPosition, eOrientation orientation)
        {
            GraphicsPath gPath = new GraphicsPath();

            if(orientation==eOrientation.Horizontal)
            {
                if (ticksPosition == eTicksPosition.Top)
                {
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.Right, bounds.Bottom);
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.X, bounds.Bottom);
                    // The left edge stops Width pixels below the top, so the closing line to the
                    // top-right corner is a 45-degree slope. Example: X 10, Y 0, Width 11 closes
                    // from (10, 11) to (21, 0).
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.X, bounds.Y + bounds.Width);
                    gPath.CloseAllFigures();
                }
                else if (ticksPosition == eTicksPosition.Bottom)
                {
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.Right, bounds.Y);
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.X, bounds.Y);
                    gPath.AddLine(bounds.X, bounds.Y, bounds.X, bounds.Bottom - bounds.Width);
                    gPath.CloseAllFigures();
                }
                else
                    gPath.AddRectangle(bounds);
            }
            else
            {
                if (ticksPosition == eTicksPosition.Top)
                {
                    // In vertical orientation the full edge is the bottom one, which faces the
                    // band. The diagonal cut runs over the thumb's Height, from (X + Height, Y) to
                    // (X, Bottom).
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.Right, bounds.Bottom);
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.Right, bounds.Y);
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.X + bounds.Height, bounds.Y);
                    gPath.CloseAllFigures();
                }
                else if (ticksPosition == eTicksPosition.Bottom)
                {
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.X, bounds.Bottom);
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.X, bounds.Y);
                    gPath.AddLine(bounds.X, bounds.Y, bounds.Right - bounds.Height, bounds.Y);
                    gPath.CloseAllFigures();
                }
                else
                    gPath.AddRectangle(bounds);
            }

            return gPath;
        }

        /// <summary>
        /// Builds the mirror of GetThumbPath for the max thumb. Here the left edge in horizontal
        /// orientation, and the top edge in vertical orientation, stay full because they face the
        /// band, and the opposite corner on the tick side is cut.
        /// </summary>
        private GraphicsPath GetThumbPath2(Rectangle bounds, eTicksPosition ticksPosition, eOrientation orientation)
        {
            GraphicsPath gPath = new GraphicsPath();

            if (orientation == eOrientation.Horizontal)
            {
                if (ticksPosition == eTicksPosition.Top)
                {
                    gPath.AddLine(bounds.X, bounds.Y, bounds.X, bounds.Bottom);
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.Right, bounds.Bottom);
                    // The right edge stops Width pixels below the top, so closing back to (X, Y)
                    // cuts the top-right corner at 45 degrees.
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.Right, bounds.Y + bounds.Width);
                    gPath.CloseAllFigures();
                }
                else if (ticksPosition == eTicksPosition.Bottom)
                {
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.X, bounds.Y);
                    gPath.AddLine(bounds.X, bounds.Y, bounds.Right, bounds.Y);
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.Right, bounds.Bottom - bounds.Width);
                    gPath.CloseAllFigures();
                }
                else
                    gPath.AddRectangle(bounds);
            }
            else
            {
                if (ticksPosition == eTicksPosition.Top)
                {
                    gPath.AddLine(bounds.X, bounds.Y, bounds.Right, bounds.Y);
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.Right, bounds.Bottom);
                    gPath.AddLine(bounds.Right, bounds.Bottom, bounds.X + bounds.Height, bounds.Bottom);
                    gPath.CloseAllFigures();
                }
                else if (ticksPosition == eTicksPosition.Bottom)
                {
                    gPath.AddLine(bounds.Right, bounds.Y, bounds.X, bounds.Y);
                    gPath.AddLine(bounds.X, bounds.Y, bounds.X, bounds.Bottom);
                    gPath.AddLine(bounds.X, bounds.Bottom, bounds.Right - bounds.Height, bounds.Bottom);
                    gPath.CloseAllFigures();
                }
                else
                    gPath.AddRectangle(bounds);
            }

            return gPath;
        }

        /// <summary>
        /// Retrieves the visual style table for the specific context.
        /// </summary>
        /// <param name="item">Reference to the item to paint.</param>
        /// <param name="container">Contains the container control for the item.</param>
        /// <returns>Rendering table.</returns>
        protected virtual Office2010RangeSliderColorTable GetColorTable(RangeSliderItem item, Control container)
        {
            // When there is no container, the base RangeSlider table is used without any
            // contextual lookup.
            if (container == null)
                return _ColorTable.RangeSlider;

            Office2007ColorTable colorTable = _ColorTable;

            // Check context versions
            string contextKey = Office2007ColorTable.GetContextualKey(typeof(Office2010RangeSliderColorTable), container.GetType());
            object contextColorTable = null;
            if (container is Bar && colorTable.ContextualTables.TryGetValue(contextKey + "+" + ((Bar)container).BarType.ToString(), out contextColorTable))
                return (Office2010RangeSliderColorTable)contextColorTable;

            if (colorTable.ContextualTables.TryGetValue(contextKey, out contextColorTable))
                return (Office2010RangeSliderColorTable)contextColorTable;

            return _ColorTable.RangeSlider;
        }

        #endregion
    }
}
