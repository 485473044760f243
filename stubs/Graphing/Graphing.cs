// Stand-in for the Graphing.V3 pie-chart library (PieChart, PieSlice, Render.DrawChart), written
// from the calls in 001_LogViewerStandalone/src/FrmLogViewerReportForm.vb: the chart is drawn with
// GDI+ from the slices it is given.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Graphing.V3.Pie
{
    public class PieSlice
    {
        public PieSlice(double value, Color color, string label)
        {
            Value = value; Color = color; Label = label;
        }
        public double Value { get; private set; }
        public Color Color { get; private set; }
        public string Label { get; private set; }
    }

    public class PieChart
    {
        public PieChart()
        {
            PieSliceCollection = new List<PieSlice>();
        }
        public string KeyTitle { get; set; }
        public FontStyle KeyTitleFontStyle { get; set; }
        public Size ImageSize { get; set; }
        /// <summary>Set, but off for the one caller: the image keeps ImageSize.</summary>
        public bool AutoSize { get; set; }
        public int Diameter { get; set; }
        /// <summary>Draws a frame round the image.</summary>
        public bool GraphBorder { get; set; }
        /// <summary>Depth in pixels of the pie's edge, drawn below it in darker colours.</summary>
        public int Thickness { get; set; }
        /// <summary>Background colour.</summary>
        public Color Color { get; set; }
        public List<PieSlice> PieSliceCollection { get; private set; }
    }
}

namespace Graphing.V3
{
    using Graphing.V3.Pie;

    public class Render
    {
        private const int Margin = 10, KeyBox = 10, KeyLine = 16;

        /// <summary>Draws the slices in proportion to their values (clockwise from 12 o'clock) and,
        /// right of the pie, a key of the title and each labelled slice.</summary>
        public Image DrawChart(PieChart chart)
        {
            var keyed = chart.PieSliceCollection.Where(s => !string.IsNullOrEmpty(s.Label)).ToList();
            bool key = keyed.Count > 0 || !string.IsNullOrEmpty(chart.KeyTitle);
            using (var font = new Font(FontFamily.GenericSansSerif, 8f))
            using (var titleFont = new Font(FontFamily.GenericSansSerif, 8f, chart.KeyTitleFontStyle))
            {
                Size size = chart.ImageSize;
                var bmp = new Bitmap(Math.Max(1, size.Width), Math.Max(1, size.Height));
                using (var g = Graphics.FromImage(bmp))
                {
                    g.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias;
                    g.Clear(chart.Color);
                    double total = chart.PieSliceCollection.Sum(s => Math.Max(0, s.Value));
                    int top = (size.Height - chart.Diameter - chart.Thickness) / 2;
                    int left = key ? Margin : (size.Width - chart.Diameter) / 2;
                    for (int depth = chart.Thickness; depth >= 0; depth--)
                    {
                        var rect = new Rectangle(left, top + depth, chart.Diameter, chart.Diameter);
                        float start = -90f;
                        foreach (PieSlice slice in chart.PieSliceCollection)
                        {
                            if (total <= 0 || slice.Value <= 0) continue;
                            float sweep = (float)(slice.Value / total * 360.0);
                            Color c = depth == 0 ? slice.Color : System.Windows.Forms.ControlPaint.Dark(slice.Color);
                            using (var brush = new SolidBrush(c))
                                g.FillPie(brush, rect, start, sweep);
                            start += sweep;
                        }
                    }
                    if (key)
                    {
                        int x = left + chart.Diameter + Margin, y = Margin;
                        if (!string.IsNullOrEmpty(chart.KeyTitle))
                        {
                            g.DrawString(chart.KeyTitle, titleFont, Brushes.Black, x, y);
                            y += KeyLine;
                        }
                        foreach (PieSlice slice in keyed)
                        {
                            using (var brush = new SolidBrush(slice.Color))
                                g.FillRectangle(brush, x, y + 2, KeyBox, KeyBox);
                            g.DrawString(slice.Label, font, Brushes.Black, x + KeyBox + 4, y);
                            y += KeyLine;
                        }
                    }
                    if (chart.GraphBorder)
                        g.DrawRectangle(Pens.Black, 0, 0, size.Width - 1, size.Height - 1);
                }
                return bmp;
            }
        }
    }
}
