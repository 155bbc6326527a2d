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
        msoShapeRectangle = 1,
        msoShapeParallelogram = 2,
        msoShapeTrapezoid = 3,
        msoShapeDiamond = 4,
        msoShapeRoundedRectangle = 5,
        msoShapeIsoscelesTriangle = 7,
        msoShapeOval = 9,
        msoShapeHexagon = 10,
        msoShapeRegularPentagon = 12,
        msoShapeHeart = 21,
        msoShapeLightningBolt = 22,
        msoShapeDoubleBracket = 25,
        msoShapeDoubleBrace = 26,
        msoShapeRightArrow = 33,
        msoShapeLeftArrow = 34,
        msoShapeUpArrow = 35,
        msoShapeDownArrow = 36,
        msoShape4pointStar = 91,
        msoShape5pointStar = 92,
        msoShapeRectangularCallout = 105,
        msoShape6pointStar = 147,
        msoShapeMathPlus = 163,
        msoShapeMathMinus = 164,
        msoShapeCloud = 179
    }

    public enum MsoHorizontalAnchor
    {
        msoHorizontalAnchorMixed = -2,
        msoAnchorNone = 1,
        msoAnchorCenter = 2
    }

    public enum MsoConnectorType
    {
        msoConnectorTypeMixed = -2,
        msoConnectorStraight = 1,
        msoConnectorElbow = 2,
        msoConnectorCurve = 3
    }

    public enum MsoAutomationSecurity
    {
        msoAutomationSecurityLow = 1,
        msoAutomationSecurityByUI = 2,
        msoAutomationSecurityForceDisable = 3
    }

    public enum MsoVerticalAnchor
    {
        msoAnchorTop = 1,
        msoAnchorTopBaseline = 2,
        msoAnchorMiddle = 3,
        msoAnchorBottom = 4,
        msoAnchorBottomBaseLine = 5
    }

    public enum MsoDocProperties
    {
        msoPropertyTypeNumber = 1,
        msoPropertyTypeBoolean = 2,
        msoPropertyTypeDate = 3,
        msoPropertyTypeString = 4,
        msoPropertyTypeFloat = 5
    }
}
