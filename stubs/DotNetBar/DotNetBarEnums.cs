// Stand-in for the DevComponents.DotNetBar enumerations the suite names (style, colour, layout and
// alignment settings of the DotNetBar controls). Only the values the callers use are declared; the
// callers' numeric casts (CType(17, eTooltipColor), CType(3, eButtonColor)) give plain int values.
using System;

namespace DevComponents.DotNetBar
{
    public enum eButtonColor { None, BlueWithBackground, OrangeWithBackground, Office2007WithBackground, BlueOrb, Flat }
    public enum eDotNetBarStyle { StyleManagerControlled, Office2003, Office2007, Metro, OfficeMobile2014 }
    public enum eCornerType { Square, Rounded }
    public enum eColorSchemePart
    {
        None, BarBackground, BarBackground2, BarDockedBorder, ItemPressedBackground, ItemPressedBackground2,
        ItemText, PanelBackground, PanelBackground2, PanelBorder, PanelText
    }
    public enum eBorderType { None, SingleLine }
    public enum eBackgroundImagePosition { Stretch, Center, Tile, Left, Right, CenterLeft, BottomRight }
    public enum eStyle { Metro, Office2010Black, VisualStudio2010Blue }
    public enum eCheckBoxStyle { CheckBox, RadioButton }
    public enum eImagePosition { Left, Top, Right, Bottom }
    public enum eTooltipColor { Default, Lemon, Office2003, SilverWithBackground }
    public enum eStyleBorderType { None, Solid }
    public enum eStyleTextAlignment { Near, Center, Far }
    public enum eWatermarkBehavior { HideOnFocus, HideNonEmpty }
    [Flags]
    public enum eBorderSide { None = 0, Left = 1, Right = 2, Top = 4, Bottom = 8, All = Left | Right | Top | Bottom }
    public enum eButtonTextAlignment { Center, Left, Right }
    public enum eDockSide { None, Document }
    public enum eTabLayoutType { FixedWithNavigationBox }
    public enum eTabStripStyle { Office2007Document, Metro }
    public enum eBarType { Toolbar, StatusBar }
    public enum eButtonStyle { Default, ImageAndText }
    public enum eCheckBoxPosition { Left, Right }
    public enum eGradientType { Linear, Radial }
    public enum eHotTrackingStyle { Default, None }
    public enum eItemAlignment { Near, Far }
    public enum eShortcut { None, AltDown }
    public enum eSplitterStyle { Office2007 }
    public enum eStyleBackgroundImage { Stretch, BottomRight }
}
