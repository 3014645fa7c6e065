// Stand-in for DevComponents DotNetBar: style objects and enumerations. Styles only store their values.
using System;
using System.ComponentModel;
using System.Drawing;

namespace DevComponents.DotNetBar
{
    /// <summary>Stored style values of an element (background, border, text).</summary>
    [ToolboxItem(false)]
    public class ElementStyle : Component
    {
        public string Name { get; set; } = "";
        public string Class { get; set; } = "";
        public Color BackColor { get; set; }
        public Color BackColor2 { get; set; }
        public Color TextColor { get; set; }
        public eCornerType CornerType { get; set; }
        public eStyleTextAlignment TextAlignment { get; set; }
    }

    /// <summary>A colour given directly or by a colour-scheme part.</summary>
    public class ColorEx
    {
        public Color Color { get; set; }
        public eColorSchemePart ColorSchemePart { get; set; }
    }

    /// <summary>Stored style values of a panel or title.</summary>
    public class ItemStyle
    {
        public StringAlignment Alignment { get; set; }
        public ColorEx BackColor1 { get; } = new ColorEx();
        public ColorEx BackColor2 { get; } = new ColorEx();
        public ColorEx BorderColor { get; } = new ColorEx();
        public ColorEx ForeColor { get; } = new ColorEx();
        public eBorderType Border { get; set; }
        public int GradientAngle { get; set; }
    }

    public abstract class ShapeDescriptor { }
    public class RoundRectangleShapeDescriptor : ShapeDescriptor
    {
        /// <summary>
        /// The corner size is kept but nothing reads it here; in DotNetBar the descriptor gives a
        /// control rounded corners of that size.
        /// </summary>
        readonly int _cornerSize;
        public RoundRectangleShapeDescriptor(int cornerSize) { _cornerSize = cornerSize; }
    }

    /// <summary>Holds the application's DotNetBar style; only stores it.</summary>
    public class StyleManager : Component { }

    public enum eDotNetBarStyle { OfficeXP, Office2003, VS2005, Office2007, StyleManagerControlled, Windows7, Office2010, Metro, VS2012 = 8, OfficeMobile2014 = 9, Office2016 = 10 }
    public enum eCornerType { Inherit, Square, Rounded, Diagonal }
    public enum eButtonColor { Orange, OrangeWithBackground, Office2007WithBackground, Blue, BlueWithBackground, Magenta, MagentaWithBackground, BlueOrb, Flat }
    public enum eButtonStyle { Default, TextOnlyAlways, ImageAndText }
    public enum eImagePosition { Left, Right, Top, Bottom }
    public enum eSymbolSet { Default, Awesome, Material }
    public enum eBorderType { None, SingleLine, Sunken, Raised, Etched, Bump, DoubleLine, RaisedInner }
    public enum eColorSchemePart { None, BarDockedBorder, ItemText, PanelBackground, PanelBackground2, PanelBorder, PanelText }
    public enum eStyleTextAlignment { Near, Center, Far }
    public enum eTabItemColor { Default, Blue, Yellow, Green, Red, Purple, Cyan, Orange, Magenta }
    public enum eTabStripStyle { Flat, Office2003, OneNote, VS2005, Office2007Document, Metro }
    public enum eTitleButtonAlignment { Left, Right }
    public enum eProgressBarItemColor { Normal, Paused, Error }
    public enum eToastGlowColor { None, Blue, Orange, Red, Green }
    public enum eToastPosition { TopLeft, TopCenter, TopRight, MiddleLeft, MiddleCenter, MiddleRight, BottomLeft, BottomCenter, BottomRight }
}
