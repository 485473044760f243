/*
 * Paints the Metro tab strip: its background style over the client area and, when the caption is
 * visible, the title text in the caption's text rectangle. ReulculateBounds stores three
 * rectangles on the strip (text area, search box and quick toolbar), and Render reads them back.
 * Render calls ReulculateBounds whenever any of the three is still empty, so the layout is worked
 * out lazily at paint time. The title falls back to the form's text. A markup body, when present,
 * is laid out against the text rectangle, and that layout is reused until the rectangle changes.
 */
using System;
using System.Drawing;
using DevComponents.DotNetBar.Metro.ColorTables;
using DevComponents.DotNetBar.Rendering;
using DevComponents.DotNetBar.TextMarkup;
using System.Windows.Forms;
using DevComponents.DotNetBar.Metro;

namespace DevComponents.DotNetBar.Metro.Rendering
{
    internal class MetroTabStripMetroRenderer : MetroRenderer
    {
        /// <summary>
        /// Renders the UI
        /// </summary>
        /// <param name="renderingInfo">Structure containing all required information needed to successfully renderer the UI.</param>
        public override void Render(MetroRendererInfo renderingInfo)
        {
            MetroTabStrip mse = (MetroTabStrip)renderingInfo.Control;
            Graphics g = renderingInfo.PaintEventArgs.Graphics;

            MetroTabStripColorTable colors = renderingInfo.ColorTable.MetroTab.TabStrip;
            Rectangle rect = mse.ClientRectangle;

            if (colors.BackgroundStyle != null)
            {
                ElementStyleDisplayInfo displayInfo = new ElementStyleDisplayInfo(colors.BackgroundStyle, g, rect);
                ElementStyleDisplay.PaintBackground(displayInfo);
            }

            if (mse.CaptionVisible)
            {
                // If ReulculateBounds returns early and leaves QuickToolbarBounds empty, this
                // condition stays true, and the bounds are recalculated on every paint.
                if (mse.TextARect.IsEmpty || mse.SearchBoxBounds.IsEmpty || mse.QuickToolbarBounds.IsEmpty)
                    ReulculateBounds(mse, renderingInfo);

                Color textColor = renderingInfo.ColorTable.MetroTab.ActiveCaptionText;
                eTextFormat _CaptionTextFormat = renderingInfo.ColorTable.MetroTab.CaptionTextFormat;
                Form frm = mse.FindForm();
                bool formActive = true;
                if (frm != null)
                {
                    // && binds tighter than ||. The caption counts as inactive when a non-MDI form
                    // is not Form.ActiveForm, or when an MDI child is not its parent's
                    // ActiveMdiChild.
                    if (frm != Form.ActiveForm && frm.MdiParent == null || frm.MdiParent != null && frm.MdiParent.ActiveMdiChild != frm)
                    {
                        textColor = renderingInfo.ColorTable.MetroTab.InactiveCaptionText;
                        formActive = false;
                    }
                }

                Font textFont = SystemFonts.DefaultFont;
                // Tracks whether this method owns textFont; the strip's own CaptionFont is never
                // disposed here.
                bool disposeFont = true;
                if (mse.CaptionFont != null)
                {
                    textFont.Dispose();
                    textFont = mse.CaptionFont;
                    disposeFont = false;
                }

                string titleText = mse.TitleText;
                if (string.IsNullOrEmpty(titleText) && frm != null)
                    titleText = frm.Text;
                bool hasMarkup = mse._TitleMarkup != null;

                Rectangle rectTextArea = mse.TextARect;
                // The text is inset 12 pixels from the left edge of the stored text area.
                rectTextArea.X += 12;
                rectTextArea.Width -= 12;
                if (StyleManager.Style == eStyle.OfficeMobile2014)
                {
                    rectTextArea.Y -= 2;
                    rectTextArea.Height -= 2;
                    if (!mse.SearchBoxBounds.IsEmpty && rectTextArea.Width > mse.SearchBoxBounds.Width)
                    {
                        // In OfficeMobile2014 the title moves right by half the search box width
                        // plus 18. For a 200-pixel search box, X grows by 118 and Width shrinks by
                        // 118.
                        rectTextArea.X = rectTextArea.X + (mse.SearchBoxBounds.Width / 2 + 2 * 9);
                        rectTextArea.Width = rectTextArea.Width - (mse.SearchBoxBounds.Width / 2 + 2 * 9);
                    }

                    if (!mse.QuickToolbarBounds.IsEmpty && rectTextArea.Width > mse.QuickToolbarBounds.Width)
                    {
                        // Moving X left and widening by the same amount keeps the right edge
                        // fixed. For an 80-pixel quick toolbar, the text starts 40 pixels further
                        // left.
                        rectTextArea.X -= mse.QuickToolbarBounds.Width / 2;
                        rectTextArea.Width += mse.QuickToolbarBounds.Width / 2;
                    }
                }
                if (!hasMarkup)
                {
                    TextDrawing.DrawString(g, titleText, textFont, textColor, rectTextArea, _CaptionTextFormat);
                }
                else
                {
                    MarkupDrawContext dc = new MarkupDrawContext(g, textFont, textColor, mse.RightToLeft == System.Windows.Forms.RightToLeft.Yes, rectTextArea, false);
                    dc.AllowMultiLine = false;
                    // On an inactive form, colors set in the markup are ignored, so the whole
                    // title uses the inactive caption color.
                    dc.IgnoreFormattingColors = !formActive;
                    MarkupBody body = mse._TitleMarkup;
                    Rectangle rect2 = rectTextArea;
                    // Measuring and fitting the markup happens only when the text rectangle
                    // differs from the cached _LayoutBounds; otherwise the earlier layout is
                    // reused.
                    if (mse._LayoutBounds != rect2)
                    {
                        body.Measure(rect2.Size, dc);
                        body.AutoFit(rect2, dc);
                        mse._LayoutBounds = rect2;
                        Rectangle mbRect = body.Bounds;
                        if (mbRect.Width < rect2.Width)
                            mbRect.Offset((rect2.Width - mbRect.Width) / 2, 0);
                        if (mbRect.Height < rect2.Height)
                            mbRect.Offset(0, (rect2.Height - mbRect.Height) / 2);
                        body.Bounds = mbRect;
                    }
                    var clip = g.Clip;
                    // Rendering is limited to the text area, and the clip saved before this is put
                    // back afterwards.
                    g.SetClip(rect2, System.Drawing.Drawing2D.CombineMode.Intersect);
                    body.Render(dc);
                    g.Clip = clip;
                    if (clip != null)
                        clip.Dispose();
                }
                if (disposeFont)
                    textFont.Dispose();
            }
        }

        /// <summary>
        /// Derives the caption's text, search box and quick toolbar rectangles from the quick
        /// toolbar items that are displayed, and stores them on the strip. It does nothing when the
        /// caption is hidden. qatWidth becomes the inner edge of the left-hand items and srchWidth
        /// the inner edge of the right-hand ones; the text area is the span between them.
        /// </summary>
        private void ReulculateBounds(MetroTabStrip mse, MetroRendererInfo renderingInfo)
        {
            if (!mse.CaptionVisible)
                return;
            bool isRTL = mse.RightToLeft == RightToLeft.Yes;
            Form frm = mse.FindForm();
            FormWindowState fwindState = frm != null ? frm.WindowState : FormWindowState.Normal;
            int qatWidth = 0;
            int srchWidth = 0;
            Size srch = Size.Empty;
            // Walks the items from last to first. Each visible far-aligned item overwrites
            // srchWidth, so the edge kept is from the lowest-index far item seen. The first
            // near-aligned item after index 0 sets qatWidth and ends the walk.
            for (int i = mse.QuickToolbarItems.Count - 1; i >= 0; i--)
            {
                BaseItem item = mse.QuickToolbarItems[i];
                if (item.Visible && item.Displayed)
                {
                    if (item is QatCustomizeItem)
                        srch = item.DisplayRectangle.Size;
                    if (item.ItemAlignment == eItemAlignment.Near && item.Visible && i > 0)
                    {
                        if (isRTL)
                            qatWidth = item.DisplayRectangle.X;
                        else
                            qatWidth = item.DisplayRectangle.Right;
                        break;
                    }
                    else if (item.ItemAlignment == eItemAlignment.Far && item.Visible)
                    {
                        if (isRTL)
                            srchWidth = item.DisplayRectangle.Right;
                        else
                            srchWidth = item.DisplayRectangle.X;
                    }
                }
            }

            // When the caption container has a search box, its edge replaces qatWidth, whatever
            // the item walk found.
            if( mse.CaptionContainerItem is MetroTabStripCaptionContainer && ((MetroTabStripCaptionContainer)mse.CaptionContainerItem).SearchBox != null)
            {
                if (isRTL)
                    qatWidth = ((MetroTabStripCaptionContainer)mse.CaptionContainerItem).SearchBox.DisplayRectangle.X;
                else
                    qatWidth = ((MetroTabStripCaptionContainer)mse.CaptionContainerItem).SearchBox.DisplayRectangle.Right;
                srch = ((MetroTabStripCaptionContainer)mse.CaptionContainerItem).SearchBox.DisplayRectangle.Size;
            }

            // The width reduces to srchWidth - qatWidth. For example, with qatWidth 120 and
            // srchWidth 400, the text area spans X 120 to 400, width 280. With no far items
            // srchWidth is 0, so the width is negative.
            Rectangle captionTextAreaBounds = new Rectangle(qatWidth, 2, mse.CaptionContainerItem.WidthInternal - qatWidth - (mse.CaptionContainerItem.WidthInternal - srchWidth), (int)mse.CalculateCaptionHeight());
            mse.TextARect = captionTextAreaBounds;
            if (srchWidth > 0)
            {
                // In right-to-left layout the search box starts at the text area's X and is
                // srchWidth wide. Otherwise it runs from srchWidth to the container's right edge.
                if (isRTL)
                    mse.SearchBoxBounds = new Rectangle(captionTextAreaBounds.X, captionTextAreaBounds.Y, srchWidth, captionTextAreaBounds.Height);
                else
                    mse.SearchBoxBounds = new Rectangle(srchWidth, captionTextAreaBounds.Y, mse.CaptionContainerItem.WidthInternal - srchWidth, captionTextAreaBounds.Height);
            }
            // Stops before QuickToolbarBounds is set when no left edge was found or the text area
            // is empty or negative, as with srchWidth 0.
            if (qatWidth == 0 || captionTextAreaBounds.Height <= 0 || captionTextAreaBounds.Width <= 0)
                return;
            // Calculate bounds for quick toolbar
            BaseItem center = mse.GetCenterAlignedQuickAccessToolbarItem();
            if (center != null)
            {
                int centerIndex = mse.QuickToolbarItems.IndexOf(center);
                if(mse.QuickToolbarItems.Count-1>centerIndex)
                {
                    BaseItem rightSide = mse.QuickToolbarItems[centerIndex+1];
                    if (isRTL)
                        captionTextAreaBounds.Width -= (captionTextAreaBounds.Right - rightSide.DisplayRectangle.Right);
                    else
                    {
                        captionTextAreaBounds.Width -= (rightSide.DisplayRectangle.X - captionTextAreaBounds.X);
                        captionTextAreaBounds.X = rightSide.DisplayRectangle.X;
                    }
                }
            }

            // The quick toolbar rectangle runs from X 0 to qatWidth, keeps Y at 2, and is 6 pixels
            // taller than the tallest caption item.
            captionTextAreaBounds.Height = ((MetroTabStripCaptionContainer)mse.CaptionContainerItem).MaxItemHeight + 6;
            captionTextAreaBounds.X = 0;
            captionTextAreaBounds.Width = qatWidth;
            mse.QuickToolbarBounds = captionTextAreaBounds;
        }
    }
}
