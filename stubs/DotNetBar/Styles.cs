// Stand-in for DevComponents.DotNetBar's style objects: ElementStyle (and its collection), the
// panel ItemStyle with its ColorEx colours, the bar ColorScheme, the input-button settings,
// StyleManager and Metro.ColorTables.MetroColorGeneratorParameters. They keep what they are
// given; the stand-in controls read BackColor/TextColor from them where a colour is set.
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    public class ElementStyle : Component
    {
        public string Name { get; set; } = "";
        public string Class { get; set; } = "";
        public Color BackColor { get; set; } = Color.Empty;
        public Color BackColor2 { get; set; } = Color.Empty;
        public eColorSchemePart BackColorSchemePart { get; set; }
        public eColorSchemePart BackColor2SchemePart { get; set; }
        public int BackColorGradientAngle { get; set; }
        public eGradientType BackColorGradientType { get; set; }
        public byte BackgroundImageAlpha { get; set; } = 255;
        public eStyleBackgroundImage BackgroundImagePosition { get; set; }
        public eStyleBorderType BorderBottom { get; set; }
        public eStyleBorderType BorderLeft { get; set; }
        public eStyleBorderType BorderRight { get; set; }
        public eStyleBorderType BorderTop { get; set; }
        public int BorderBottomWidth { get; set; }
        public int BorderLeftWidth { get; set; }
        public int BorderRightWidth { get; set; }
        public int BorderTopWidth { get; set; }
        public Color BorderColor { get; set; } = Color.Empty;
        public eColorSchemePart BorderColorSchemePart { get; set; }
        public eColorSchemePart BorderTopColorSchemePart { get; set; }
        public int CornerDiameter { get; set; }
        public eCornerType CornerType { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
        public eStyleTextAlignment TextLineAlignment { get; set; }
        public Color TextColor { get; set; } = Color.Empty;
        public eColorSchemePart TextColorSchemePart { get; set; }
    }

    public class ElementStyleCollection : CollectionBase
    {
        public ElementStyle this[int index] => (ElementStyle)List[index];
        public void Add(ElementStyle style) => List.Add(style);
    }

    /// <summary>A colour given either directly or as a part of the colour scheme.</summary>
    public class ColorEx
    {
        public Color Color { get; set; } = Color.Empty;
        public eColorSchemePart ColorSchemePart { get; set; }
    }

    /// <summary>The style of PanelEx and TabControlPanel.</summary>
    public class ItemStyle : Component
    {
        public StringAlignment Alignment { get; set; }
        public ColorEx BackColor1 { get; } = new ColorEx();
        public ColorEx BackColor2 { get; } = new ColorEx();
        public ColorEx BorderColor { get; } = new ColorEx();
        public ColorEx ForeColor { get; } = new ColorEx();
        public eBackgroundImagePosition BackgroundImagePosition { get; set; }
        public eBorderType Border { get; set; }
        public eBorderSide BorderSide { get; set; } = eBorderSide.All;
        public int GradientAngle { get; set; }
    }

    public class ColorScheme
    {
        public Color BarBackground { get; set; } = Color.Empty;
        public Color BarBackground2 { get; set; } = Color.Empty;
        public Color BarCaptionBackground { get; set; } = Color.Empty;
        public Color BarCaptionBackground2 { get; set; } = Color.Empty;
    }

    /// <summary>Settings of a button shown inside an input control (custom, clear, drop-down).</summary>
    public class InputButtonSettings
    {
        private bool _visible;
        internal event EventHandler VisibleChanged;
        public bool Visible { get => _visible; set { if (_visible == value) return; _visible = value; VisibleChanged?.Invoke(this, EventArgs.Empty); } }
        public eShortcut Shortcut { get; set; }
    }

    /// <summary>Keeps the application-wide style the forms ask for.</summary>
    public class StyleManager : Component
    {
        public StyleManager() { }
        public StyleManager(IContainer container) : this() { container?.Add(this); }
        public eStyle ManagerStyle { get; set; }
        public Color ManagerColorTint { get; set; } = Color.Empty;
        public Metro.ColorTables.MetroColorGeneratorParameters MetroColorParameters { get; set; }
    }
}

namespace DevComponents.DotNetBar.Metro.ColorTables
{
    public struct MetroColorGeneratorParameters
    {
        public MetroColorGeneratorParameters(Color canvasColor, Color baseColor)
        {
            CanvasColor = canvasColor;
            BaseColor = baseColor;
        }
        public Color CanvasColor { get; set; }
        public Color BaseColor { get; set; }
    }
}
