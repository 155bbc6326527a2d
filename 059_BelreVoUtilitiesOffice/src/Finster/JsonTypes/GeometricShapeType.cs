/*
 * Lists the named shape kinds a geometric shape can take: basic polygons, stars, arrows, callouts,
 * symbols, and line and straight-connector forms.
 */
namespace BelreVo.Utilities.Office.Finster.JsonTypes
{
    internal enum GeometricShapeType
    {
        rectangle,
        ellipse,
        triangle,
        diamond,
        pentagon,
        hexagon,
        star4,
        star5,
        star6,
        roundedRectangle,
        parallelogram,
        trapezoid,
        arrow,
        arrowLeft,
        arrowUp,
        arrowDown,
        callout,
        cloud,
        heart,
        lightning,
        bracePair,
        bracketPair,
        plus,
        minus,
        line,
        straightConnector
    }
}
