/*
 * Two static lookup tables translate finster's JSON enum values into Office interop enums for
 * PowerPoint. Each Convert call is a dictionary lookup with a fixed fallback, so an unmapped value
 * never throws. Both tables are filled once, when the class is first used, and they are only read
 * after that.
 */
using System.Collections.Generic;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using Microsoft.Office.Core;

namespace BelreVo.Utilities.Office.Finster.Converters
{
    /// <summary>
    /// Defines how to convert a shape's text vertical alignment from finster to PowerPoint
    /// </summary>
    internal class ConvertVerticalAnchor
    {
        /// <summary>
        /// Only three values are mapped. Any other ShapeVerticalAlignment value, including an
        /// integer cast to the enum, falls through to the default below.
        /// </summary>
        private static readonly Dictionary<ShapeVerticalAlignment, MsoVerticalAnchor> _map = new Dictionary<ShapeVerticalAlignment, MsoVerticalAnchor>
        {
            { ShapeVerticalAlignment.top, MsoVerticalAnchor.msoAnchorTop },
            { ShapeVerticalAlignment.middle, MsoVerticalAnchor.msoAnchorMiddle },
            { ShapeVerticalAlignment.bottom, MsoVerticalAnchor.msoAnchorBottom },
        };

        public static MsoVerticalAnchor Convert(ShapeVerticalAlignment type)
        {
            // For example, middle gives msoAnchorMiddle, and an unmapped value gives msoAnchorTop.
            return _map.TryGetValue(type, out var anchor) ? anchor : MsoVerticalAnchor.msoAnchorTop;
        }
    }

    /// <summary>
    /// Defines how to convert finster's geometric shape types to PowerPoint's auto shapes; lines
    /// and connectors are drawn by their own calls.
    /// </summary>
    internal class ConvertGeometricShape
    {
        /// <summary>
        /// Several names differ between the two enums: ellipse maps to msoShapeOval, triangle to
        /// the isosceles triangle, plain arrow to the right arrow, and callout to the rectangular
        /// callout. A GeometricShapeType member added without an entry here silently becomes a
        /// rectangle.
        /// </summary>
        private static readonly Dictionary<GeometricShapeType, MsoAutoShapeType> _map = new Dictionary<GeometricShapeType, MsoAutoShapeType>
        {
            { GeometricShapeType.rectangle, MsoAutoShapeType.msoShapeRectangle },
            { GeometricShapeType.ellipse, MsoAutoShapeType.msoShapeOval },
            { GeometricShapeType.triangle, MsoAutoShapeType.msoShapeIsoscelesTriangle },
            { GeometricShapeType.diamond, MsoAutoShapeType.msoShapeDiamond },
            { GeometricShapeType.pentagon, MsoAutoShapeType.msoShapeRegularPentagon },
            { GeometricShapeType.hexagon, MsoAutoShapeType.msoShapeHexagon },
            { GeometricShapeType.star4, MsoAutoShapeType.msoShape4pointStar },
            { GeometricShapeType.star5, MsoAutoShapeType.msoShape5pointStar },
            { GeometricShapeType.star6, MsoAutoShapeType.msoShape6pointStar },
            { GeometricShapeType.roundedRectangle, MsoAutoShapeType.msoShapeRoundedRectangle },
            { GeometricShapeType.parallelogram, MsoAutoShapeType.msoShapeParallelogram },
            { GeometricShapeType.trapezoid, MsoAutoShapeType.msoShapeTrapezoid },
            { GeometricShapeType.arrow, MsoAutoShapeType.msoShapeRightArrow },
            { GeometricShapeType.arrowLeft, MsoAutoShapeType.msoShapeLeftArrow },
            { GeometricShapeType.arrowUp, MsoAutoShapeType.msoShapeUpArrow },
            { GeometricShapeType.arrowDown, MsoAutoShapeType.msoShapeDownArrow },
            { GeometricShapeType.callout, MsoAutoShapeType.msoShapeRectangularCallout },
            { GeometricShapeType.cloud, MsoAutoShapeType.msoShapeCloud },
            { GeometricShapeType.heart, MsoAutoShapeType.msoShapeHeart },
            { GeometricShapeType.lightning, MsoAutoShapeType.msoShapeLightningBolt },
            { GeometricShapeType.bracePair, MsoAutoShapeType.msoShapeDoubleBrace },
            { GeometricShapeType.bracketPair, MsoAutoShapeType.msoShapeDoubleBracket },
            { GeometricShapeType.plus, MsoAutoShapeType.msoShapeMathPlus },
            { GeometricShapeType.minus, MsoAutoShapeType.msoShapeMathMinus },
        };

        public static MsoAutoShapeType Convert(GeometricShapeType type)
        {
            // Any value not in the table, whether new or invalid, is drawn as a plain rectangle
            // instead of raising an error.
            return _map.TryGetValue(type, out var shape) ? shape : MsoAutoShapeType.msoShapeRectangle;
        }
    }
}
