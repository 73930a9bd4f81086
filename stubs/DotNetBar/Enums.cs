// Stands in for the style enums of DevComponents.DotNetBar (commercial WinForms library, not served by any
// registry). They are plain values here: the stand-in controls keep them but draw with plain WinForms.
using System;

namespace DevComponents.DotNetBar
{
    public enum eCornerType { Inherit, Square, Rounded, Diagonal }
    public enum eDotNetBarStyle { OfficeXP, Office2003, VS2005, Office2007, Office2010, Windows7, Metro, StyleManagerControlled, VS2005Tab }
    public enum eColorSchemePart
    {
        None, PanelBorder, PanelText, PanelBackground, PanelBackground2, BarBackground, BarBackground2, ItemText,
        ItemPressedBackground, ItemPressedBackground2, BarDockedBorder, BarCaptionBackground, BarCaptionText
    }
    public enum eButtonColor { Blue, BlueWithBackground, BlueOrb, Flat, Magenta, MagentaWithBackground, Office2007WithBackground, Orange, OrangeOrb, OrangeWithBackground }
    public enum eBorderType { None, SingleLine, DoubleLine, Etched, Raised, Sunken, Bump, RaisedInner }
    public enum eCheckBoxStyle { CheckBox, RadioButton }
    [Flags]
    public enum eBorderSide { None = 0, Left = 1, Right = 2, Top = 4, Bottom = 8, All = 15 }
    public enum eStyleBorderType { None, Solid, Dash, Dot, DashDot, DashDotDot, Double, Etched, Raised }
    public enum eStyleTextAlignment { Near, Center, Far }
    public enum eStyle
    {
        Office2007Blue, Office2007Silver, Office2007Black, Office2007VistaGlass, Office2010Silver, Office2010Blue,
        Office2010Black, Windows7Blue, VisualStudio2010Blue, Office2016, Metro
    }
    public enum eImagePosition { Left, Right, Top, Bottom }
    public enum eBackgroundImagePosition { Stretch, CenterLeft, CenterRight, Center, TopLeft, TopRight, BottomLeft, BottomRight, Tile, Right, RightBottom, MiddleRight }
    public enum eStyleBackgroundImage { Stretch, Center, Tile, TopLeft, TopRight, BottomLeft, BottomRight }
    public enum eWatermarkBehavior { HideOnFocus, HideNonEmpty }
    public enum eTabStripStyle { Flat, Office2003, OneNote, VS2005, Office2007Document, Office2007Dock, SimulatedTheme, Metro }
    public enum eTabLayoutType { FitContainer, FixedWithNavigationBox, MultiLine, MultiLineFit }
    public enum eSplitterStyle { Office2003, Office2007, Mozilla }
    public enum eShortcut { None, AltDownArrow }
    public enum eItemAlignment { Near, Center, Far }
    public enum eButtonStyle { Default, TextOnlyAlways, ImageAndText }
    public enum eButtonTextAlignment { Left, Center, Right }
    public enum eBarType { Toolbar, MenuBar, StatusBar, DockWindow }
}
