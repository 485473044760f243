/*
 * Paints a SwitchButtonItem in a flat, square-cornered style. It places the button box inside the
 * item, draws the optional label to the left of the box, and then draws the bordered track, the
 * sliding on and off parts and the knob. Each run recomputes ButtonBounds, OnPartBounds,
 * OffPartBounds and SwitchBounds and writes them back to the item, so those values match the last
 * paint. It keeps the base class's color table and layout rules but replaces Paint entirely and
 * never calls the base method.
 */
using System;
using System.Drawing;

namespace DevComponents.DotNetBar.Metro.Rendering
{
    /// <summary>
    /// Uses the ColorTable inherited from Office2010SwitchButtonPainter; Paint reads
    /// ColorTable.SwitchButton with no null check, so a table must be assigned before painting.
    /// </summary>
    internal class MetroSwitchButtonPainter : DevComponents.DotNetBar.Rendering.Office2010SwitchButtonPainter
    {
        /// <summary>
        /// Paints the SwitchButton item
        /// </summary>
        public override void Paint(DevComponents.DotNetBar.Rendering.SwitchButtonRenderEventArgs e)
        {
            SwitchButtonItem item = e.SwitchButtonItem;
            bool enabled = item.Enabled;
            // A disabled item takes all of its colours from the Disabled table; a null table is
            // replaced by a new SwitchButtonColorTable.
            var colorTable = enabled ? ColorTable.SwitchButton.Default : ColorTable.SwitchButton.Disabled;
            if (colorTable == null)
                colorTable = new DevComponents.DotNetBar.Rendering.SwitchButtonColorTable();

            Rectangle itemBounds = item.Bounds;
            Graphics g = e.Graphics;

            // ItemAlignment only matters inside an AdvTree, where Far and Center move the box and
            // any other alignment keeps the item's left edge; everywhere else the box is pinned
            // right, e.g. Bounds X=10, Width=100, Margin.Right=2, ButtonWidth=66 gives
            // X=110-2-66=42.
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
            // Centres the box vertically between the margins, e.g. Y=0, Height=30, Margin top and
            // bottom 2, ButtonHeight=22 gives Y=0+2+(30-4-22)/2=4.
            itemBounds.Y = itemBounds.Y + item.Margin.Top + (itemBounds.Height - item.Margin.Vertical - item.ButtonHeight) / 2;
            itemBounds.Height = item.ButtonHeight;
            item.ButtonBounds = itemBounds;

            // The glass flag selects how both the label and the on/off captions are drawn.
            bool glassEnabled = e.ContainerControl != null && e.ContainerControl.GlassEnabled && ((item.Parent is DevComponents.DotNetBar.Bar && !(e.ContainerControl.ContainerControl is DevComponents.DotNetBar.Ribbon.RibbonControl)) || (item.Parent is DevComponents.DotNetBar.ItemPanel && item.EffectiveStyle == eDotNetBarStyle.Office2010));

            if (item.TextVisible && !String.IsNullOrEmpty(item.Text))
            {
                Rectangle textBounds = item.Bounds;
                // The label gets the item width to the left of the box, minus the right margin and
                // the text padding.
                textBounds.Width -= (item.ButtonWidth + item.Margin.Right + item.TextPadding.Horizontal);
                textBounds.Y += item.TextPadding.Top;
                textBounds.X += item.TextPadding.Left;
                textBounds.Height -= item.TextPadding.Vertical;

                bool rtl = e.RightToLeft;

                Color textColor = !item.TextColor.IsEmpty && enabled ? item.TextColor : colorTable.TextColor;
                Font textFont = e.Font;

                eTextFormat tf = eTextFormat.VerticalCenter;
                // tf is fixed to VerticalCenter, so markup is always centred on the full item
                // height and the hotkey prefix stays visible; the markup bounds must be assigned
                // before Render uses them.
                if (item.TextMarkupBody != null)
                {
                    DevComponents.DotNetBar.TextMarkup.MarkupDrawContext ctx = new DevComponents.DotNetBar.TextMarkup.MarkupDrawContext(g, textFont, textColor, rtl);
                    ctx.HotKeyPrefixVisible = (tf & eTextFormat.HidePrefix) != eTextFormat.HidePrefix;
                    if ((tf & eTextFormat.VerticalCenter) == eTextFormat.VerticalCenter)
                        textBounds.Y = item.TopInternal + (item.Bounds.Height - item.TextMarkupBody.Bounds.Height) / 2;
                    else if ((tf & eTextFormat.Bottom) == eTextFormat.Bottom)
                        textBounds.Y = textBounds.Y + (item.TextMarkupBody.Bounds.Height - textBounds.Height + 1);
                    textBounds.Height = item.TextMarkupBody.Bounds.Height;
                    item.TextMarkupBody.Bounds = textBounds;
                    item.TextMarkupBody.Render(ctx);
                }
                else
                {
                    // On glass with UseGDIGlass set, neither branch runs and no label is drawn
                    // here.
                    if (glassEnabled)
                    {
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

            // Without a SwitchFont, a bold version of the event font is used for the on/off
            // captions.
            Font switchFont = item.SwitchFont != null ? item.SwitchFont : new Font(e.Font, FontStyle.Bold);
            Color offTextColor = !item.OffTextColor.IsEmpty && enabled ? item.OffTextColor : colorTable.OffTextColor;
            Color onTextColor = !item.OnTextColor.IsEmpty && enabled ? item.OnTextColor : colorTable.OnTextColor;


            // When off, the knob's left edge sits SwitchOffset from the box's left; when on, its
            // right edge sits SwitchOffset from the box's right; both are clamped to the box. With
            // X=42, Width=66, SwitchWidth=28 and offset 0: off gives 42, on gives 108-28=80.
            int switchOffX = Math.Min(itemBounds.X + item.SwitchOffset, itemBounds.Right);
            if (switchOn)
                switchOffX = Math.Max(itemBounds.Right - switchWidth - item.SwitchOffset, itemBounds.X);

            Color borderColor = !item.BorderColor.IsEmpty && enabled ? item.BorderColor : colorTable.BorderColor;
            Color offBackColor = !item.OffBackColor.IsEmpty && enabled ? item.OffBackColor : colorTable.OffBackColor;
            Color onBackColor = !item.OnBackColor.IsEmpty && enabled ? item.OnBackColor : colorTable.OnBackColor;


            // The border is drawn before the parts; the 2 px inset clip below keeps the fills
            // inside it.
            DisplayHelp.DrawRectangle(g, borderColor, itemBounds);

            Rectangle r = itemBounds;
            r.Inflate(-2, -2);
            System.Drawing.Drawing2D.GraphicsPath rectPath = new System.Drawing.Drawing2D.GraphicsPath();
            rectPath.AddRectangle(r);
            // The saved clip is restored and disposed once both parts are drawn.
            System.Drawing.Region oldClip = g.Clip;
            g.SetClip(rectPath, System.Drawing.Drawing2D.CombineMode.Intersect);
            rectPath.Dispose();

            // The on part lies left of the knob and overlaps it by 2 px. Width is 66-28+2=40, so
            // off spans 4..44, which is mostly clipped away, and on spans 42..82.
            Rectangle rOn = new Rectangle(switchOffX - (itemBounds.Width - switchWidth), itemBounds.Y, itemBounds.Width - switchWidth + 2, itemBounds.Height);
            // The item stores the un-inset bounds; only the painted fill is shrunk by 2 px.
            item.OnPartBounds = rOn;
            rOn.Inflate(-2, -2);
            DisplayHelp.FillRectangle(g, rOn, onBackColor);
            // Empty captions are skipped; on glass with UseTextRenderer the legacy drawing path is
            // used.
            if (!String.IsNullOrEmpty(onText))
            {
                if (glassEnabled && DevComponents.DotNetBar.BarUtilities.UseTextRenderer)
                    DevComponents.DotNetBar.TextDrawing.DrawStringLegacy(g, onText, switchFont, onTextColor, rOn, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);
                else
                    DevComponents.DotNetBar.TextDrawing.DrawString(g, onText, switchFont, onTextColor, rOn, eTextFormat.HorizontalCenter | eTextFormat.NoClipping | 
                    eTextFormat.VerticalCenter);
            }

            // The off part starts 2 px inside the knob: off spans 68..108, on spans 106..146 and
            // is clipped out.
            Rectangle rOff = new Rectangle(switchOffX + switchWidth - 2, itemBounds.Y, itemBounds.Width - switchWidth + 2, itemBounds.Height);
            item.OffPartBounds = rOff;
            rOff.Inflate(-2, -2);
            DisplayHelp.FillRectangle(g, rOff, offBackColor);
            if (!String.IsNullOrEmpty(offText))
            {
                if (glassEnabled && DevComponents.DotNetBar.BarUtilities.UseTextRenderer)
                    DevComponents.DotNetBar.TextDrawing.DrawStringLegacy(g, offText, switchFont, offTextColor, rOff, eTextFormat.HorizontalCenter | eTextFormat.VerticalCenter);
                else
                    DevComponents.DotNetBar.TextDrawing.DrawString(g, offText, switchFont, offTextColor, rOff, eTextFormat.HorizontalCenter | eTextFormat.NoClipping | eTextFormat.VerticalCenter);
            }

            // The clip is restored before the knob so the knob can cover the full box height,
            // border included.
            g.Clip = oldClip;
            oldClip.Dispose();

            Rectangle r2 = new Rectangle(switchOffX, itemBounds.Y, switchWidth, itemBounds.Height);
            item.SwitchBounds = r2;

            Color switchBorderColor = !item.SwitchBorderColor.IsEmpty && enabled ? item.SwitchBorderColor : colorTable.SwitchBorderColor;
            Color switchBackColor = !item.SwitchBackColor.IsEmpty && enabled ? item.SwitchBackColor : colorTable.SwitchBackColor;


            // While on, the table's SwitchOnBackColor replaces the knob colour only when the item
            // sets no SwitchBackColor; an item colour blocks it even when the item is disabled.
            if (!colorTable.SwitchOnBackColor.IsEmpty && item.Value)
            {
                if (item.SwitchBackColor.IsEmpty)
                    switchBackColor = colorTable.SwitchOnBackColor;
            }
            DisplayHelp.FillRectangle(g, r2, switchBackColor);
            if (!switchBorderColor.IsEmpty)
                DisplayHelp.DrawRectangle(g, switchBorderColor, r2);
            // Draws a 7x10 padlock centred on the knob, e.g. a 28x22 knob puts it at offset
            // (10,6); smoothing is turned off for pixel-exact strokes and then restored.
            if (item.IsReadOnly && item.ShowReadOnlyMarker)
            {
                Color c = item.ReadOnlyMarkerColor;
                Rectangle markerRect = new Rectangle(r2.X + (r2.Width - 7) / 2, r2.Y + (r2.Height - 10) / 2, 7, 10);
                System.Drawing.Drawing2D.SmoothingMode mode = g.SmoothingMode;
                g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None;
                using (System.Drawing.SolidBrush brush = new SolidBrush(c))
                {
                    // The lock body fills the lower 6 px, with a 1x2 white keyhole.
                    g.FillRectangle(brush, new Rectangle(markerRect.X, markerRect.Y + 4, markerRect.Width, markerRect.Height - 4));
                    g.FillRectangle(Brushes.White, new Rectangle(markerRect.X + 3, markerRect.Y + 5, 1, 2));
                }
                using (Pen pen = new Pen(c, 1))
                {
                    // The shackle is a top bar plus two 3 px uprights.
                    g.DrawLine(pen, markerRect.X + 2, markerRect.Y, markerRect.X + 4, markerRect.Y);
                    g.DrawLine(pen, markerRect.X + 1, markerRect.Y + 1, markerRect.X + 1, markerRect.Y + 3);
                    g.DrawLine(pen, markerRect.X + 5, markerRect.Y + 1, markerRect.X + 5, markerRect.Y + 3);
                }
                g.SmoothingMode = mode;
            }
        }
    }
}
