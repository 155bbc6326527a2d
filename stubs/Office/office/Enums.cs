// Stands in for Office: shared enumerations that the parts' copies (ColorFormat, BulletFormat2) and the
// stand-in's shapes name. Their members come as callers need them.
namespace Microsoft.Office.Core
{
    public enum MsoColorType
    {
    }

    public enum MsoThemeColorIndex
    {
    }

    public enum MsoNumberedBulletStyle
    {
    }

    public enum MsoBulletType
    {
    }

    public enum MsoTextOrientation
    {
        msoTextOrientationHorizontal = 1
    }

    public enum MsoAutoShapeType
    {
        msoShapeRectangle = 1
    }
}
