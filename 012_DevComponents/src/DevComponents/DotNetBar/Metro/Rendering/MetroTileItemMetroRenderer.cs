/*
 * Paints a MetroTileItem by drawing its frames. Render sets up the Graphics transform: it shrinks
 * the tile while a drag is in progress, and during a frame transition it draws the outgoing and
 * incoming frames with vertical offsets. It then restores the saved transform. RenderFrame draws
 * one frame in layers: the style background, the matching sub-item, the image or symbol, the body
 * text, the title and the check marker. The image takes its place first, and the text fills the
 * room it leaves. Hover and press states change the frame bounds by a few pixels to give a pressed
 * or raised look.
 */
using System;
using DevComponents.DotNetBar.Metro.ColorTables;
using System.Drawing;
using DevComponents.DotNetBar.Rendering;
using DevComponents.DotNetBar.TextMarkup;
using System.Drawing.Drawing2D;

namespace DevComponents.DotNetBar.Metro.Rendering
{
    /// <summary>
    /// Provides Metro UI rendering of the items.
    /// </summary>
    internal class MetroTileItemMetroRenderer:MetroRenderer
    {
        /// <summary>
        /// Pixel step used to inset the frame and shift the title for the hover state.
        /// </summary>
        private static readonly int TileFrameTransitionOffsetDistance = 1;
        /// <summary>
        /// Extra inset applied while the left button is held down, on top of the base inset.
        /// </summary>
        private static readonly int TileFrameTransitionNegativeOffsetDistance = 2;
        private static readonly int TileFrameFadeOutTowardOrigin = -4;
        /// <summary>
        /// Distance, in pixels, that a tile is shifted when it shows a designer insertion marker.
        /// </summary>
        private static readonly int DesignMarkOffset = 10;

        /// <summary>
        /// Size of the triangular check marker drawn in the top-right corner of a checked tile.
        /// </summary>
        private static readonly System.Drawing.Size CheckSize = new System.Drawing.Size(27, 27);

        /// <summary>
        /// Renders the UI
        /// </summary>
        /// <param name="renderingInfo">Structure containing all required information needed to successfully renderer the UI.</param>
        public override void Render(MetroRendererInfo renderingInfo)
        {
            MetroTileItem tileItem = (MetroTileItem)renderingInfo.Control;
            // A tile with no frames is filled with a red diagonal hatch, and nothing else is
            // drawn.
            if (tileItem.Frames.Count == 0)
            {
                using (HatchBrush br = new HatchBrush(System.Drawing.Drawing2D.HatchStyle.ForwardDiagonal, Color.Red))
                {
                    renderingInfo.PaintEventArgs.Graphics.FillRectangle(br, tileItem.Bounds);
                }
                return;
            }
            Matrix transform = null;
            float scaleByPixels = 0.95f;
            Matrix scaleTransform = null;
            if (renderingInfo.ItemPaintArgs.DragInProgress)
            {
                transform = renderingInfo.PaintEventArgs.Graphics.Transform;
                // The scale matrix replaces the current transform. The old transform is kept in
                // transform and put back at the end.
                scaleTransform = new System.Drawing.Drawing2D.Matrix(scaleByPixels, 0f, 0f, scaleByPixels, 0f, 0f);
                // The translation is applied before the scale, so the tile shrinks about its
                // center. For width 200: (200 / 0.95 - 200) / 2 ≈ 5.26, which becomes about 5
                // device pixels after scaling, giving a 190-pixel tile with 5 pixels on each side.
                float translateX = (tileItem.WidthInternal * (1 / scaleByPixels) - tileItem.WidthInternal) / 2;
                float translateY = (tileItem.HeightInternal * (1 / scaleByPixels) - tileItem.HeightInternal) / 2;
                scaleTransform.Translate(translateX, translateY);
                renderingInfo.PaintEventArgs.Graphics.Transform = scaleTransform;
            }
            // A transition is drawn only while the offset is non-zero and the two frame indexes
            // differ.
            if (tileItem.CurrentFrameOffset != 0 && tileItem.LastFrame != tileItem.CurrentFrame)
            {
                Graphics g = renderingInfo.PaintEventArgs.Graphics;
                if (transform == null) transform = g.Transform;
                // Render last one
                g.TranslateTransform(0, -(tileItem.HeightInternal - tileItem.CurrentFrameOffset - TileFrameTransitionOffsetDistance * 2), MatrixOrder.Append);
                RenderFrame(renderingInfo, tileItem.LastFrame);
                // Resets to the base transform (scaled when dragging), so the second translation
                // is not added on top of the first.
                if (scaleTransform != null) g.Transform = scaleTransform; else g.Transform = transform;
                // Now render next one
                g.TranslateTransform(0, tileItem.CurrentFrameOffset, MatrixOrder.Append);
                RenderFrame(renderingInfo, tileItem.CurrentFrame);
            }
            else
            {
                RenderFrame(renderingInfo, tileItem.CurrentFrame);
            }

            if (transform != null)
            {
                renderingInfo.PaintEventArgs.Graphics.Transform = transform;
                transform.Dispose();
            }
        }

        /// <summary>
        /// Draws one frame of the tile into its bounds. The bounds are adjusted for dragging, the
        /// mouse state and any designer insertion marker. Layout goes from the outside in: the
        /// style background, then the padded inner area, then the image, which carves space out of
        /// the text area.
        /// </summary>
        private void RenderFrame(MetroRendererInfo renderingInfo, int frameIndex)
        {
            MetroTileItem mt = (MetroTileItem)renderingInfo.Control;
            MetroTileFrame frame = mt.Frames[frameIndex];
            MetroTileColorTable colors = renderingInfo.ColorTable.MetroTile;
            Graphics g = renderingInfo.PaintEventArgs.Graphics;
            Rectangle bounds = mt.Bounds;
            Region oldClip = null;

            // While the tile is being dragged, its bounds follow the cursor. Drawing is clipped to
            // the moved bounds, and the previous clip is restored at the end of this method.
            if (!mt.DragStartPoint.IsEmpty)
            {
                // Move as mouse moves
                bounds.Location = renderingInfo.ItemPaintArgs.ContainerControl.PointToClient(System.Windows.Forms.Control.MousePosition);
                // Shift by the grab point so the tile follows where it was grabbed.
                bounds.Offset(-mt.DragStartPoint.X, -mt.DragStartPoint.Y);
                oldClip = g.Clip;
                g.SetClip(bounds, CombineMode.Replace);
            }

            System.Windows.Forms.Control container = mt.ContainerControl as System.Windows.Forms.Control;

            // Every frame is inset by 1 pixel. Pressing adds 2 more, and hovering gives the 1
            // back. A 150×150 tile at (10,10) becomes (11,11,148,148) normally, (14,14,142,142)
            // while pressed and (10,10,150,150) on hover.
            bounds.Inflate(-TileFrameTransitionOffsetDistance, -TileFrameTransitionOffsetDistance);
            if (mt.IsLeftMouseButtonDown)
            {
                bounds.Inflate(-TileFrameTransitionNegativeOffsetDistance, -TileFrameTransitionNegativeOffsetDistance);
            }
            else if (mt.IsMouseOver)
            {
                bounds.Inflate(TileFrameTransitionOffsetDistance, TileFrameTransitionOffsetDistance);
            }

            // Render design time mark
            var dmark = mt.DesignInsertMarker;
            if (dmark == eDesignInsertPosition.Before)
            {
                if (mt.IsDesignMarkHorizontal)
                {
                    bounds.Offset(-DesignMarkOffset, 0);
                }
                else
                {
                    bounds.Offset(0, -DesignMarkOffset);
                }
                // Clearing the clip lets the shifted tile draw outside any clip set earlier,
                // including the drag clip.
                g.ResetClip();
            }
            else if (dmark == eDesignInsertPosition.After)
            {
                if (mt.IsDesignMarkHorizontal)
                {
                    bounds.Offset(DesignMarkOffset, 0);
                }
                else
                {
                    bounds.Offset(0, DesignMarkOffset);
                }
                g.ResetClip();
            }

            bool disposeStyle = false;
            bool isEnabled = mt.GetEnabled(renderingInfo.ItemPaintArgs.ContainerControl);
            // disposeStyle tells whether the returned style must be disposed by this method; that
            // happens just before the clip is restored.
            ElementStyle style = ElementStyleDisplay.GetElementStyle(frame.EffectiveStyle, out disposeStyle);
            // Bounds are capped at 2048 by 1600 pixels before painting.
            if (bounds.Width > 2048) bounds.Width = 2048;
            if (bounds.Height > 1600) bounds.Height = 1600;
            if (isEnabled)
            {
                ElementStyleDisplayInfo displayInfo = new ElementStyleDisplayInfo(style, g, bounds);
                ElementStyleDisplay.Paint(displayInfo);
            }
            else
            {
                Color backColor = mt.DisabledBackColor;
                // A disabled tile gets a flat fill: DisabledBackColor when it is set, otherwise
                // the lighter canvas shade.
                using (SolidBrush b = new SolidBrush(!backColor.IsEmpty ? mt.DisabledBackColor : renderingInfo.ColorTable.MetroPartColors.CanvasColorLighterShade))
                {
                    g.FillRectangle(b, bounds);
                }
            }

            // The text area starts as the frame bounds minus the style padding, then reacts to the
            // mouse state.
            System.Drawing.Rectangle innerBounds = bounds;
            innerBounds.X += style.PaddingLeft;
            innerBounds.Y += style.PaddingTop;
            innerBounds.Width -= style.PaddingHorizontal;
            innerBounds.Height -= style.PaddingVertical;

            if (mt.IsLeftMouseButtonDown)
            {
                // While pressed, the text area grows 4 pixels in each direction, which makes up
                // for the extra 2-pixel inset on each side.
                innerBounds.Width += TileFrameTransitionNegativeOffsetDistance * 2;
                innerBounds.Height += TileFrameTransitionNegativeOffsetDistance * 2;
            }
            else if (mt.IsMouseOver)
            {
                innerBounds.Inflate(-TileFrameTransitionOffsetDistance, -TileFrameTransitionOffsetDistance);
            }

            if (mt.SubItems.Count > 0)
            {
                // Only the sub-item whose index matches the frame index is painted. Frames with no
                // matching sub-item show none.
                if (frameIndex < mt.SubItems.Count)
                {
                    BaseItem item = mt.SubItems[frameIndex];
                    if (item.Displayed)
                    {
                        // The sub-item is centered vertically in the space below the top padding
                        // and above the title. With Y 0, height 150, top padding 10, title height
                        // 20 and item height 40: 10 + (140 - 20 - 40) / 2 = 50.
                        item.TopInternal = bounds.Y + style.PaddingTop + ((bounds.Height - style.PaddingTop) - frame.TitleTextBounds.Height - item.HeightInternal) / 2;
                        item.LeftInternal = bounds.X + style.PaddingLeft;
                        item.WidthInternal = mt.TileSize.Width - style.PaddingHorizontal;
                        item.Paint(renderingInfo.ItemPaintArgs);
                    }
                }
            }
            Image image = frame.Image;
            ContentAlignment imageAlignment = frame.ImageTextAlignment;
            Color textColor = !isEnabled ? renderingInfo.ColorTable.MetroPartColors.CanvasColorLightShade : style.TextColor;
            Color symbolColor = textColor;
            if (!frame.SymbolColor.IsEmpty)
                symbolColor = frame.SymbolColor;
            if (image != null || !string.IsNullOrEmpty(frame.Symbol))
            {
                // Draw Image
                Font symbolFont = null;
                Rectangle imageBounds = Rectangle.Empty;
                // A symbol, when set, is drawn instead of the image, and it is sized by measuring
                // its text.
                if(string.IsNullOrEmpty(frame.Symbol))
                    imageBounds = new Rectangle(0, 0, image.Width, image.Height);
                else
                {
                    symbolFont = DevComponents.DotNetBar.Controls.Symbols.GetFontAwesome(frame.SymbolSize);
                    Size textSize = TextDrawing.MeasureString(g, frame.Symbol, symbolFont);
                    // The font's cell descent is converted to pixels and rounded up. For size 20
                    // with descent 512 and em height 2048, that is 5, and 5 pixels are taken off
                    // the measured height.
                    int fd = (int)Math.Ceiling((double)(symbolFont.FontFamily.GetCellDescent(symbolFont.Style) * symbolFont.Size / symbolFont.FontFamily.GetEmHeight(symbolFont.Style)));
                    textSize.Height -= fd;
                    imageBounds = new Rectangle(0, 0, textSize.Width, textSize.Height);
                }
                // Positions are relative to the frame's top-left corner, and alignments measure
                // from TileSize rather than from bounds.
                imageBounds.Offset(bounds.Location);
                

                // Each alignment places the image, adds ImageIndent, and then takes its space out
                // of innerBounds. Left alignments push the text right, top and bottom alignments
                // reduce its height, and right alignments only narrow it.
                if (imageAlignment == ContentAlignment.TopLeft)
                {
                    innerBounds.X += imageBounds.Width + frame.ImageIndent.X;
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;

                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                }
                else if (imageAlignment == ContentAlignment.TopCenter)
                {
                    // For tile width 150 and a 48-pixel image, the image starts 51 pixels in, and
                    // the text area starts below the image plus its indent.
                    imageBounds.X = imageBounds.X + (mt.TileSize.Width - imageBounds.Width) / 2;
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                    innerBounds.Y += imageBounds.Height + frame.ImageIndent.Y;
                    innerBounds.Height -= imageBounds.Height;
                }
                else if (imageAlignment == ContentAlignment.TopRight)
                {
                    imageBounds.X = imageBounds.X + (mt.TileSize.Width - imageBounds.Width - frame.ImageIndent.X);
                    imageBounds.Offset(0, frame.ImageIndent.Y);
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;
                }
                else if (imageAlignment == ContentAlignment.BottomCenter)
                {
                    imageBounds.Offset((mt.TileSize.Width - imageBounds.Width) / 2, mt.TileSize.Height - imageBounds.Height);
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                    innerBounds.Height -= imageBounds.Height;
                }
                else if (imageAlignment == ContentAlignment.BottomLeft)
                {
                    imageBounds.Offset(0, mt.TileSize.Height - imageBounds.Height);
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                    innerBounds.X += imageBounds.Width + frame.ImageIndent.X;
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;
                }
                else if (imageAlignment == ContentAlignment.BottomRight)
                {
                    imageBounds.Offset(mt.TileSize.Width - imageBounds.Width - frame.ImageIndent.X, mt.TileSize.Height - imageBounds.Height);
                    imageBounds.Offset(0, frame.ImageIndent.Y);
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;
                }
                else if (imageAlignment == ContentAlignment.MiddleCenter)
                {
                    imageBounds.Offset((mt.TileSize.Width - imageBounds.Width) / 2, (mt.TileSize.Height - imageBounds.Height) / 2);
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                    // With the image centered, the text runs from 1 pixel below the image to the
                    // old bottom. Its height is clamped at 0 when the image reaches past that
                    // bottom.
                    innerBounds.Height = Math.Max(0, innerBounds.Bottom - imageBounds.Bottom);
                    innerBounds.Y = imageBounds.Bottom + 1;
                }
                else if (imageAlignment == ContentAlignment.MiddleLeft)
                {
                    imageBounds.Offset(0, (mt.TileSize.Height - imageBounds.Height) / 2);
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                    innerBounds.X += imageBounds.Width + frame.ImageIndent.X;
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;
                }
                else if (imageAlignment == ContentAlignment.MiddleRight)
                {
                    imageBounds.Offset(mt.TileSize.Width - imageBounds.Width - frame.ImageIndent.X, (mt.TileSize.Height - imageBounds.Height) / 2);
                    imageBounds.Offset(0, frame.ImageIndent.Y);
                    innerBounds.Width -= imageBounds.Width + frame.ImageIndent.X;
                }
                else
                {
                    // Any other alignment leaves the image at the top-left corner, moved only by
                    // the indent, and does not change the text area.
                    imageBounds.Offset(frame.ImageIndent.X, frame.ImageIndent.Y);
                }
                if (string.IsNullOrEmpty(frame.Symbol))
                    g.DrawImage(image, imageBounds);
                else
                    TextDrawing.DrawStringLegacy(g, frame.Symbol, symbolFont, symbolColor, new Rectangle(imageBounds.X,imageBounds.Y,0,0), eTextFormat.Default);
            }

            // Text is skipped when the image left no room or when the frame has no text.
            if (innerBounds.Width > 0 && innerBounds.Height > 0 && frame.Text != null)
            {
                Font textFont = renderingInfo.DefaultFont;
                if (style.Font != null) textFont = style.Font;
                bool isRtl = renderingInfo.RightToLeft;
                if (frame.TextMarkupBody == null)
                {
                    // Word-wrapped, unclipped text gets vertical and horizontal alignment flags
                    // from the style. Near alignment adds no flag.
                    eTextFormat textFormat = eTextFormat.NoClipping | eTextFormat.WordBreak;
                    if (style.TextLineAlignment == eStyleTextAlignment.Center)
                    {
                        textFormat |= eTextFormat.VerticalCenter;
                    }
                    else if (style.TextLineAlignment == eStyleTextAlignment.Far)
                    {
                        textFormat |= eTextFormat.Bottom;
                    }

                    if (style.TextAlignment == eStyleTextAlignment.Center)
                        textFormat |= eTextFormat.HorizontalCenter;
                    else if (style.TextAlignment == eStyleTextAlignment.Far)
                        textFormat |= eTextFormat.Right;

                    if (frame.Text.Contains("Explorer"))
                    {
                        Console.WriteLine("{0}    {1}", innerBounds, DateTime.Now);
                    }

                    TextDrawing.DrawString(g, frame.Text, textFont, textColor, innerBounds, textFormat);
                }
                else
                {
                    MarkupDrawContext dc = new MarkupDrawContext(g, textFont, textColor, isRtl);
                    dc.HotKeyPrefixVisible = false;
                    dc.ContextObject = mt;
                    Rectangle measureBounds = innerBounds;
                    // The markup body is placed in the current text area on every paint, without
                    // being measured again.
                    frame.TextMarkupBody.Bounds = measureBounds;

                    frame.TextMarkupBody.Render(dc);
                }
            }

            if (frame.TitleText != null)
            {
                Color textColor2 = !isEnabled ? renderingInfo.ColorTable.MetroPartColors.CanvasColorLightShade : frame.TitleTextColor;
                // An empty title color falls back to the style's text color. A disabled tile
                // always uses the light canvas shade.
                if (textColor2.IsEmpty) textColor2 = style.TextColor;
                Font textFont2 = mt.GetTextFont(frame, style, container);
                Rectangle textBounds = frame.TitleTextBounds;
                // TitleTextBounds is relative to the tile, so it is moved by the frame's location
                // and shifted 1 pixel for hover or press.
                textBounds.Offset(bounds.Location);
                if (mt.IsLeftMouseButtonDown)
                {
                    textBounds.Offset(1, 1);
                }
                else if (mt.IsMouseOver)
                {
                    textBounds.Offset(TileFrameTransitionOffsetDistance, TileFrameTransitionOffsetDistance);
                }
                TextDrawing.DrawString(g, frame.TitleText, textFont2, textColor2, textBounds, eTextFormat.SingleLine);
            }

            if (mt.Checked)
            {
                // Render check marker
                Rectangle checkRect = new Rectangle(bounds.Right - CheckSize.Width,
                    bounds.Y,
                    CheckSize.Width,
                    CheckSize.Height);

                using (System.Drawing.Drawing2D.GraphicsPath path = new System.Drawing.Drawing2D.GraphicsPath())
                {
                    // The top edge and the right edge, closed by CloseFigure, form a right
                    // triangle in the top-right corner of the frame.
                    path.AddLine(checkRect.X, checkRect.Y, checkRect.Right - 1, checkRect.Y);
                    path.AddLine(checkRect.Right - 1, checkRect.Y, checkRect.Right - 1, checkRect.Bottom - 1);
                    path.CloseFigure();
                    using (SolidBrush b = new SolidBrush(colors.CheckBackground))
                    {
                        g.FillPath(b, path);
                    }
                }
                
                using (SolidBrush b = new SolidBrush(colors.CheckForeground))
                {
                    Rectangle r = new Rectangle();
                    r.Size = new System.Drawing.Size(11, 11);
                    // An 11-pixel circle sits 3 pixels in from the right and 2 pixels down, with a
                    // two-segment tick drawn inside it using a 2-pixel pen.
                    r.X = checkRect.Right - r.Size.Width - 3;
                    r.Y = checkRect.Y + 2;
                    using (Pen p = new Pen(colors.CheckForeground, 2))
                    {
                        g.DrawEllipse(p, r);
                        g.DrawLine(p, r.X + 3, r.Y + 5, r.X + 6, r.Y + 8);
                        g.DrawLine(p, r.X + 6, r.Y + 8, r.X + 9, r.Y + 3);
                    }
                }
            }

            if (disposeStyle)
                style.Dispose();

            if (oldClip != null)
            {
                g.Clip = oldClip;
                oldClip.Dispose();
            }
        }

    }
}
