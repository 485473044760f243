/*
 * Paints a SwitchButtonItem in a rounded, shaded style and serves as the base class for
 * MetroSwitchButtonPainter. Paint lays out the button box, draws the optional label, and fills the
 * sliding on and off parts under a rounded clip. It then draws the border, an inner top shade, the
 * knob with its shadow and highlight, and an optional read-only padlock. The computed bounds are
 * written back to the item. Colours come from the item when it is enabled and sets them, and
 * otherwise from ColorTable.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Drawing.Drawing2D;

namespace DevComponents.DotNetBar.Rendering
{
    internal class Office2010SwitchButtonPainter : SwitchButtonPainter, DevComponents.DotNetBar.Rendering.IOffice2007Painter
    {
        #region Internal Implementation
        /// <summary>
        /// Corner radius for the border, the off part and the knob; the clip and the on part use
        /// cornerSize-1, and the inner shade is inset by cornerSize/2, which is 1.
        /// </summary>
        private static readonly int cornerSize = 2;
        /// <summary>
        /// Must be set before Paint runs, because Paint dereferences ColorTable.SwitchButton
        /// without a null check.
        /// </summary>
        private Office2007ColorTable _colorTable;

        /// <summary>
        /// Sets or gets color table associated with painting of SwitchButton item
        /// </summary>
        public Office2007ColorTable ColorTable
        {
            get { return _colorTable; }

            set { _colorTable = value; }
        }

        /// <summary>
        /// Paints the SwitchButton item
        /// </summary>
        public override void Paint(SwitchButtonRenderEventArgs e)
        {
            SwitchButtonItem item = e.SwitchButtonItem;
            bool enabled = item.Enabled;
            // Every colour of a disabled item comes from the Disabled table; a missing table falls
            // back to a new SwitchButtonColorTable.
            var colorTable = enabled ? ColorTable.SwitchButton.Default : ColorTable.SwitchButton.Disabled;
            if (colorTable == null)
                colorTable = new SwitchButtonColorTable();

            Rectangle itemBounds = item.Bounds;

            // Outside an AdvTree the box is always right-aligned. Inside one, Far right-aligns it,
            // Center centres it, and any other alignment leaves it at the item's left edge.
            if (e.ContainerControl != null && e.ContainerControl.ContainerControl is DevComponents.AdvTree.AdvTree)
            {
                if (item.ItemAlignment == eItemAlignment.Far)
                    itemBounds.X = itemBounds.Right - item.Margin.Right - item.ButtonWidth;
                else if (item.ItemAlignment == eItemAlignment.Center)
                    itemBounds.X = itemBounds.X + (itemBounds.Width - item.ButtonWidth) / 2;
            }
            else
                itemBounds.X = itemBounds.Right - item.Margin.Right - item.ButtonWidth;
            itemBounds.Width = item.ButtonWidth;
            // The box is centred between the top and bottom margins: with Height=30, margins 2 and
            // 2, and ButtonHeight=22, Y rises by 2+(30-4-22)/2=4.
            itemBounds.Y = itemBounds.Y + item.Margin.Top + (itemBounds.Height - item.Margin.Vertical - item.ButtonHeight) / 2;
            itemBounds.Height = item.ButtonHeight;
            item.ButtonBounds = itemBounds;

            // Glass applies when the container has glass enabled and the item is either on a Bar
            // outside a RibbonControl or in an ItemPanel with the Office2010 effective style.
            bool glassEnabled = e.ContainerControl != null && e.ContainerControl.GlassEnabled && ((item.Parent is DevComponents.DotNetBar.Bar && !(e.ContainerControl.ContainerControl is DevComponents.DotNetBar.Ribbon.RibbonControl)) || (item.Parent is DevComponents.DotNetBar.ItemPanel && item.EffectiveStyle == eDotNetBarStyle.Office2010));

            Graphics g = e.Graphics;
            if (item.TextVisible && !String.IsNullOrEmpty(item.Text))
            {
                Rectangle textBounds = item.Bounds;
                // The label takes the space left of the box, reduced by the right margin and the
                // text padding.
                textBounds.Width -= (item.ButtonWidth + item.Margin.Right + item.TextPadding.Horizontal);
                textBounds.Y += item.TextPadding.Top;
                textBounds.X += item.TextPadding.Left;
                textBounds.Height -= item.TextPadding.Vertical;

                bool rtl = e.RightToLeft;

                Color textColor = !item.TextColor.IsEmpty && enabled ? item.TextColor : colorTable.TextColor;
                Font textFont = e.Font;

                eTextFormat tf = eTextFormat.VerticalCenter;
                if (item.TextMarkupBody != null)
                {
                    DevComponents.DotNetBar.TextMarkup.MarkupDrawContext ctx = new DevComponents.DotNetBar.TextMarkup.MarkupDrawContext(g, textFont, textColor, rtl);
                    ctx.HotKeyPrefixVisible = (tf & eTextFormat.HidePrefix) != eTextFormat.HidePrefix;
                    // tf is always VerticalCenter here, so markup is centred on the whole item
                    // height.
                    if ((tf & eTextFormat.VerticalCenter) == eTextFormat.VerticalCenter)
                        textBounds.Y = item.TopInternal + (item.Bounds.Height - item.TextMarkupBody.Bounds.Height) / 2;
                    else if ((tf & eTextFormat.Bottom) == eTextFormat.Bottom)
                        textBounds.Y = textBounds.Y + (item.TextMarkupBody.Bounds.Height - textBounds.Height + 1);
                    textBounds.Height = item.TextMarkupBody.Bounds.Height;
                    // Render lays out from these bounds, so they are assigned first.
                    item.TextMarkupBody.Bounds = textBounds;
                    item.TextMarkupBody.Render(ctx);
                }
                else
                {
                    if (glassEnabled)
                    {
                        // When UseGDIGlass is set on glass, this method draws no label.
                        if (!e.ContainerControl.UseGDIGlass)
                        {
                            GlassTextPainter.PaintTextOnGlass(g, item.Text, textFont, textBounds, DevComponents.DotNetBar.TextDrawing.GetTextFormat(tf));
                        }
                    }
                    else
                    {
                        DevComponents.DotNetBar.TextDrawing.DrawString(g, item.Text, textFont, textColor, textBounds, tf);
                    }
                }
            }
            bool switchOn = item.Value;

            int switchWidth = item.SwitchWidth;

            string offText = item.OffText;
            string onText = item.OnText;

            // Captions default to a bold version of the event font.
            Font switchFont = item.SwitchFont != null ? item.SwitchFont : new Font(e.Font, FontStyle.Bold);
            Color offTextColor = !item.OffTextColor.IsEmpty && enabled ? item.OffTextColor : colorTable.OffTextColor;
            Color onTextColor = !item.OnTextColor.IsEmpty && enabled ? item.OnTextColor : colorTable.OnTextColor;


            // The knob's x position is clamped to the box; e.g. with X=42, Width=66,
            // SwitchWidth=28 and SwitchOffset 0, off gives 42 and on gives 108-28=80.
            int switchOffX = Math.Min(itemBounds.X + item.SwitchOffset, itemBounds.Right);
            if (switchOn)
                switchOffX = Math.Max(itemBounds.Right - switchWidth - item.SwitchOffset, itemBounds.X);

            Color borderColor = !item.BorderColor.IsEmpty && enabled ? item.BorderColor : colorTable.BorderColor;
            Color offBackColor = !item.OffBackColor.IsEmpty && enabled ? item.OffBackColor : colorTable.OffBackColor;
            Color onBackColor = !item.OnBackColor.IsEmpty && enabled ? item.OnBackColor : colorTable.OnBackColor;

            // Clips to a rounded rectangle 1 px inside the box so the part fills stay within the
            // rounded border; the previous clip is kept for restoring.
            Rectangle r = itemBounds;
            r.Inflate(-1, -1);
            System.Drawing.Drawing2D.GraphicsPath rectPath = DisplayHelp.GetRoundedRectanglePath(r, cornerSize-1);
            System.Drawing.Region oldClip = g.Clip;
            g.SetClip(rectPath, System.Drawing.Drawing2D.CombineMode.Intersect);
            rectPath.Dispose();

            // The on part ends 2 px inside the knob's left side: with the numbers above it spans
            // 4..44 when off, and is mostly clipped, or 42..82 when on.
            Rectangle rOn = new Rectangle(switchOffX - (itemBounds.Width - switchWidth), itemBounds.Y, itemBounds.Width - switchWidth + 2, itemBounds.Height);
            item.OnPartBounds = rOn;
            DisplayHelp.FillRoundedRectangle(g, rOn, cornerSize-1, onBackColor);
            // Layers a second fill, from translucent black to translucent white, over the solid
            // colour; very light backgrounds (brightness above 0.9) get a fainter black.
            DisplayHelp.FillRoundedRectangle(g, rOn, cornerSize - 1, onBackColor.GetBrightness() > .9f ? Color.FromArgb(8, Color.Black) : Color.FromArgb(24, Color.Black), Color.FromArgb(32, Color.White));
            // Captions are drawn centred within the part; on glass with UseTextRenderer the legacy
            // drawing call is used.
            if (glassEnabled && DevComponents.DotNetBar.BarUtilities.UseTextRenderer)
                DevComponents.DotNetBar.TextDrawing.DrawStringLegacy(g, onText, switchFont, onTextColor, rOn, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);
            else
                DevComponents.DotNetBar.TextDrawing.DrawString(g, onText, switchFont, onTextColor, rOn, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);

            // The off part starts 2 px inside the knob's right side: it spans 68..108 when off and
            // 106..146 when on, which is clipped out.
            Rectangle rOff = new Rectangle(switchOffX + switchWidth - 2, itemBounds.Y, itemBounds.Width - switchWidth + 2, itemBounds.Height);
            item.OffPartBounds = rOff;
            // The off part is rounded with the full cornerSize, while the on part uses
            // cornerSize-1.
            DisplayHelp.FillRoundedRectangle(g, rOff, cornerSize, offBackColor);
            DisplayHelp.FillRoundedRectangle(g, rOff, cornerSize, offBackColor.GetBrightness() > .9f ? Color.FromArgb(12, Color.Black) : Color.FromArgb(32, Color.Black), Color.FromArgb(64, Color.White));
            if (glassEnabled && DevComponents.DotNetBar.BarUtilities.UseTextRenderer)
                DevComponents.DotNetBar.TextDrawing.DrawStringLegacy(g, offText, switchFont, offTextColor, rOff, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);
            else
                DevComponents.DotNetBar.TextDrawing.DrawString(g, offText, switchFont, offTextColor, rOff, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);

            // The clip is restored before the border and knob so that neither is cut by the inner
            // clip.
            g.Clip = oldClip;
            oldClip.Dispose();

            // The border is drawn after the parts, over their edges.
            DisplayHelp.DrawRoundedRectangle(g, borderColor, itemBounds, cornerSize);
            LinearGradientColorTable borderBottom = new LinearGradientColorTable(Color.FromArgb(96, Color.DarkGray), Color.Transparent, 90);
            Rectangle rc = itemBounds;
            // Insets by 1 on each side, then draws two faint lines at the top (alpha 24, then
            // alpha 8 one row lower) to form an inner top shade.
            rc.Inflate(-cornerSize / 2, -1);
            DisplayHelp.DrawLine(g, rc.X, rc.Y, rc.Right, rc.Y, Color.FromArgb(24, Color.Black), 1);
            rc.Y += 1;
            DisplayHelp.DrawLine(g, rc.X, rc.Y, rc.Right, rc.Y, Color.FromArgb(8, Color.Black), 1);

            // The knob covers the full box height at the position computed above.
            Rectangle r2 = new Rectangle(switchOffX, itemBounds.Y, switchWidth, itemBounds.Height);
            item.SwitchBounds = r2;

            Color switchBorderColor = !item.SwitchBorderColor.IsEmpty && enabled ? item.SwitchBorderColor : colorTable.SwitchBorderColor;
            Color switchBackColor = !item.SwitchBackColor.IsEmpty && enabled ? item.SwitchBackColor : colorTable.SwitchBackColor;

            // In this style the theme's on colour is applied to the knob while the switch is on,
            // and only if the item sets no knob colour.
            if (!colorTable.SwitchOnBackColor.IsEmpty && item.Value)
            {
                if (item.SwitchBackColor.IsEmpty)
                    switchBackColor = colorTable.SwitchOnBackColor;
            }

            // Draw shadow first
            if (r2.Right + 2 < itemBounds.Right)
            {
                DisplayHelp.DrawLine(g, r2.Right, r2.Y + 3, r2.Right, r2.Bottom - 2, Color.FromArgb(24, Color.Black), 1);
                DisplayHelp.DrawLine(g, r2.Right + 1, r2.Y + 3, r2.Right + 1, r2.Bottom - 2, Color.FromArgb(8, Color.Black), 1);
            }

            // The knob gets a border and fill, a translucent overlay that is fainter on light
            // colours, and then a bright highlight line one pixel below its top.
            DisplayHelp.DrawRoundedRectangle(g, switchBorderColor, switchBackColor, r2, cornerSize);
            DisplayHelp.FillRoundedRectangle(g, r2, cornerSize, switchBackColor.GetBrightness() > .9f ? Color.FromArgb(42, Color.Black) : Color.FromArgb(72, Color.Black), Color.FromArgb(64, Color.White));
            DisplayHelp.DrawLine(g, r2.X + 2, r2.Y + 1, r2.Right - 3, r2.Y + 1, Color.FromArgb(164, Color.White), 1);


            // Draws a 7x10 padlock centred on the knob with smoothing off, then restores the
            // previous smoothing mode.
            if (item.IsReadOnly && item.ShowReadOnlyMarker)
            {
                Color c = item.ReadOnlyMarkerColor;
                Rectangle markerRect = new Rectangle(r2.X + (r2.Width - 7) / 2, r2.Y + (r2.Height - 10) / 2, 7, 10);
                System.Drawing.Drawing2D.SmoothingMode mode = g.SmoothingMode;
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None;
                using (System.Drawing.SolidBrush brush = new SolidBrush(c))
                {
                    // The lower 6 px form the lock body, with a white 1x2 keyhole.
                    g.FillRectangle(brush, new Rectangle(markerRect.X, markerRect.Y + 4, markerRect.Width, markerRect.Height - 4));
                    g.FillRectangle(Brushes.White, new Rectangle(markerRect.X + 3, markerRect.Y + 5, 1, 2));
                }
                using (Pen pen = new Pen(c, 1))
                {
                    // The shackle is a top bar plus two short uprights.
                    g.DrawLine(pen, markerRect.X + 2, markerRect.Y, markerRect.X + 4, markerRect.Y);
                    g.DrawLine(pen, markerRect.X + 1, markerRect.Y + 1, markerRect.X + 1, markerRect.Y + 3);
                    g.DrawLine(pen, markerRect.X + 5, markerRect.Y + 1, markerRect.X + 5, markerRect.Y + 3);
                }
                g.SmoothingMode = mode;
            }
        }
        #endregion
    }
}
