/*
 * Translates shape-related enumeration values from the Office and PowerPoint interop libraries
 * into the extractor's own schema enums, so code outside this class can work with schema types
 * instead of COM interop types. There are four independent, stateless switch methods: shape kind,
 * auto-shape geometry, placeholder role and connector style. They can be called in any order and
 * share nothing. Every input maps by matching enum member names, not by numeric value. Any value
 * without an explicit case falls through to the target enum's Unknown member, so no method throws.
 */
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters
{
    using Core.Schema.Enums;
    using Microsoft.Office.Core;

    /// <summary>
    /// Static and internal, so only code in this assembly can call these converters and there is no
    /// instance to create or dispose. The using directive for Core.Schema.Enums sits inside the
    /// namespace block, so C# resolves it against the enclosing BelreVo namespaces before the
    /// global one.
    /// </summary>
    internal static class ShapeEnumConverter
    {
        /// <summary>
        /// Maps the broad kind of a shape to the schema ShapeType through one case per interop
        /// member. For example, MsoShapeType.msoTable matches its case and returns ShapeType.Table;
        /// an integer cast to MsoShapeType that matches no case reaches the default branch and
        /// returns ShapeType.Unknown. Because the match is by member name, reordering or
        /// renumbering ShapeType does not change results. A new interop member needs a new case
        /// here, otherwise it silently becomes Unknown.
        /// </summary>
        internal static ShapeType ConvertShapeType(MsoShapeType msoType)
        {
            // C# rejects duplicate constant case labels, so a case for an interop member whose
            // numeric value equals one already listed fails to compile rather than shadowing the
            // earlier mapping.
            switch (msoType)
            {
                // Each case returns at once, so no ordering between cases affects the result and
                // no fall-through between labels is possible.
                case MsoShapeType.msoAutoShape:
                    return ShapeType.AutoShape;
                case MsoShapeType.msoCallout:
                    return ShapeType.Callout;
                case MsoShapeType.msoChart:
                    return ShapeType.Chart;
                case MsoShapeType.msoComment:
                    return ShapeType.Comment;
                case MsoShapeType.msoFreeform:
                    return ShapeType.Freeform;
                case MsoShapeType.msoGroup:
                    return ShapeType.Group;
                case MsoShapeType.msoEmbeddedOLEObject:
                    return ShapeType.EmbeddedOLEObject;
                case MsoShapeType.msoFormControl:
                    return ShapeType.FormControl;
                case MsoShapeType.msoLine:
                    return ShapeType.Line;
                case MsoShapeType.msoLinkedOLEObject:
                    return ShapeType.LinkedOLEObject;
                case MsoShapeType.msoLinkedPicture:
                    return ShapeType.LinkedPicture;
                case MsoShapeType.msoOLEControlObject:
                    return ShapeType.OLEControlObject;
                case MsoShapeType.msoPicture:
                    return ShapeType.Picture;
                case MsoShapeType.msoPlaceholder:
                    return ShapeType.Placeholder;
                case MsoShapeType.msoTextEffect:
                    return ShapeType.TextEffect;
                case MsoShapeType.msoMedia:
                    return ShapeType.Media;
                case MsoShapeType.msoTextBox:
                    return ShapeType.TextBox;
                case MsoShapeType.msoScriptAnchor:
                    return ShapeType.ScriptAnchor;
                case MsoShapeType.msoTable:
                    return ShapeType.Table;
                case MsoShapeType.msoCanvas:
                    return ShapeType.Canvas;
                case MsoShapeType.msoDiagram:
                    return ShapeType.Diagram;
                case MsoShapeType.msoInk:
                    return ShapeType.Ink;
                case MsoShapeType.msoInkComment:
                    return ShapeType.InkComment;
                case MsoShapeType.msoSmartArt:
                    return ShapeType.SmartArt;
                // The interop mixed sentinel gets its own schema value instead of collapsing into
                // Unknown, so callers can tell "several kinds at once" apart from "unrecognised
                // kind".
                case MsoShapeType.msoShapeTypeMixed:
                    return ShapeType.Mixed;
                case MsoShapeType.msoSlicer:
                    return ShapeType.Slicer;
                // Catch-all for values with no case above, including numeric values that have no
                // named MsoShapeType member. Returning Unknown instead of throwing keeps
                // extraction going when a newer interop library reports a kind this switch does
                // not list.
                default:
                    return ShapeType.Unknown;
            }
        }

        /// <summary>
        /// Maps an auto-shape geometry to the schema AutoShapeType with one case per interop
        /// member. Schema names mostly match the interop names with the "msoShape" prefix removed.
        /// Where an interop name starts with a digit, it is reworded, because C# identifiers cannot
        /// begin with one. For example, msoShape5pointStar returns AutoShapeType.Star5Point. Any
        /// value not listed returns AutoShapeType.Unknown.
        /// </summary>
        internal static AutoShapeType ConvertAutoShapeType(MsoAutoShapeType msoType)
        {
            // The switch is on the enum itself, so its cost does not grow with the number of
            // cases. Adding a case only needs the interop member and a matching schema member to
            // exist at compile time.
            switch (msoType)
            {
                // Cases are grouped roughly as the interop members are listed, but grouping has no
                // effect on the result since each label is unique and returns at once.
                case MsoAutoShapeType.msoShapeRectangle:
                    return AutoShapeType.Rectangle;
                case MsoAutoShapeType.msoShapeRoundedRectangle:
                    return AutoShapeType.RoundedRectangle;
                case MsoAutoShapeType.msoShapeOval:
                    return AutoShapeType.Oval;
                case MsoAutoShapeType.msoShapeDiamond:
                    return AutoShapeType.Diamond;
                case MsoAutoShapeType.msoShapeIsoscelesTriangle:
                    return AutoShapeType.IsoscelesTriangle;
                case MsoAutoShapeType.msoShapeRightTriangle:
                    return AutoShapeType.RightTriangle;
                case MsoAutoShapeType.msoShapeParallelogram:
                    return AutoShapeType.Parallelogram;
                case MsoAutoShapeType.msoShapeTrapezoid:
                    return AutoShapeType.Trapezoid;
                case MsoAutoShapeType.msoShapeHexagon:
                    return AutoShapeType.Hexagon;
                case MsoAutoShapeType.msoShapeOctagon:
                    return AutoShapeType.Octagon;
                case MsoAutoShapeType.msoShapeCross:
                    return AutoShapeType.Cross;
                case MsoAutoShapeType.msoShapeRegularPentagon:
                    return AutoShapeType.RegularPentagon;
                case MsoAutoShapeType.msoShapeRightArrow:
                    return AutoShapeType.RightArrow;
                case MsoAutoShapeType.msoShapeLeftArrow:
                    return AutoShapeType.LeftArrow;
                case MsoAutoShapeType.msoShapeUpArrow:
                    return AutoShapeType.UpArrow;
                case MsoAutoShapeType.msoShapeDownArrow:
                    return AutoShapeType.DownArrow;
                case MsoAutoShapeType.msoShapeLeftRightArrow:
                    return AutoShapeType.LeftRightArrow;
                case MsoAutoShapeType.msoShapeUpDownArrow:
                    return AutoShapeType.UpDownArrow;
                case MsoAutoShapeType.msoShapeQuadArrow:
                    return AutoShapeType.QuadArrow;
                case MsoAutoShapeType.msoShapeLeftRightUpArrow:
                    return AutoShapeType.LeftRightUpArrow;
                case MsoAutoShapeType.msoShapeCube:
                    return AutoShapeType.Cube;
                case MsoAutoShapeType.msoShapeBevel:
                    return AutoShapeType.Bevel;
                case MsoAutoShapeType.msoShapeCan:
                    return AutoShapeType.Can;
                case MsoAutoShapeType.msoShapeDonut:
                    return AutoShapeType.Donut;
                case MsoAutoShapeType.msoShapeNoSymbol:
                    return AutoShapeType.NoSymbol;
                case MsoAutoShapeType.msoShapeBlockArc:
                    return AutoShapeType.BlockArc;
                case MsoAutoShapeType.msoShapeHeart:
                    return AutoShapeType.Heart;
                case MsoAutoShapeType.msoShapeLightningBolt:
                    return AutoShapeType.LightningBolt;
                case MsoAutoShapeType.msoShapeSun:
                    return AutoShapeType.Sun;
                case MsoAutoShapeType.msoShapeMoon:
                    return AutoShapeType.Moon;
                case MsoAutoShapeType.msoShapeArc:
                    return AutoShapeType.Arc;
                case MsoAutoShapeType.msoShapeBalloon:
                    return AutoShapeType.Balloon;
                case MsoAutoShapeType.msoShapeExplosion1:
                    return AutoShapeType.Explosion1;
                case MsoAutoShapeType.msoShapeExplosion2:
                    return AutoShapeType.Explosion2;
                // The flowchart members here and further down map one-to-one onto schema names
                // that keep the "Flowchart" prefix, so related geometries stay grouped by name in
                // the schema enum.
                case MsoAutoShapeType.msoShapeFlowchartProcess:
                    return AutoShapeType.FlowchartProcess;
                case MsoAutoShapeType.msoShapeFlowchartDecision:
                    return AutoShapeType.FlowchartDecision;
                case MsoAutoShapeType.msoShapeFlowchartData:
                    return AutoShapeType.FlowchartData;
                case MsoAutoShapeType.msoShapeFlowchartPredefinedProcess:
                    return AutoShapeType.FlowchartPredefinedProcess;
                case MsoAutoShapeType.msoShapeFlowchartInternalStorage:
                    return AutoShapeType.FlowchartInternalStorage;
                case MsoAutoShapeType.msoShapeFlowchartDocument:
                    return AutoShapeType.FlowchartDocument;
                case MsoAutoShapeType.msoShapeFlowchartMultidocument:
                    return AutoShapeType.FlowchartMultidocument;
                case MsoAutoShapeType.msoShapeFlowchartTerminator:
                    return AutoShapeType.FlowchartTerminator;
                case MsoAutoShapeType.msoShapeFlowchartPreparation:
                    return AutoShapeType.FlowchartPreparation;
                case MsoAutoShapeType.msoShapeFlowchartManualInput:
                    return AutoShapeType.FlowchartManualInput;
                case MsoAutoShapeType.msoShapeFlowchartManualOperation:
                    return AutoShapeType.FlowchartManualOperation;
                case MsoAutoShapeType.msoShapeFlowchartConnector:
                    return AutoShapeType.FlowchartConnector;
                case MsoAutoShapeType.msoShapeFlowchartOffpageConnector:
                    return AutoShapeType.FlowchartOffpageConnector;
                case MsoAutoShapeType.msoShapeFlowchartPunchedTape:
                    return AutoShapeType.FlowchartPunchedTape;
                case MsoAutoShapeType.msoShapeFlowchartSummingJunction:
                    return AutoShapeType.FlowchartSummingJunction;
                case MsoAutoShapeType.msoShapeFlowchartOr:
                    return AutoShapeType.FlowchartOr;
                case MsoAutoShapeType.msoShapeFlowchartCollate:
                    return AutoShapeType.FlowchartCollate;
                case MsoAutoShapeType.msoShapeFlowchartSort:
                    return AutoShapeType.FlowchartSort;
                case MsoAutoShapeType.msoShapeFlowchartExtract:
                    return AutoShapeType.FlowchartExtract;
                case MsoAutoShapeType.msoShapeFlowchartMerge:
                    return AutoShapeType.FlowchartMerge;
                case MsoAutoShapeType.msoShapeFlowchartOfflineStorage:
                    return AutoShapeType.FlowchartOfflineStorage;
                case MsoAutoShapeType.msoShapeFlowchartMagneticDisk:
                    return AutoShapeType.FlowchartMagneticDisk;
                case MsoAutoShapeType.msoShapeFlowchartDisplay:
                    return AutoShapeType.FlowchartDisplay;
                case MsoAutoShapeType.msoShapeFlowchartDelay:
                    return AutoShapeType.FlowchartDelay;
                // Action button members keep their "ActionButton" prefix in the schema, so the
                // full set remains distinguishable from ordinary geometric shapes of similar
                // appearance.
                case MsoAutoShapeType.msoShapeActionButtonCustom:
                    return AutoShapeType.ActionButtonCustom;
                case MsoAutoShapeType.msoShapeActionButtonHome:
                    return AutoShapeType.ActionButtonHome;
                case MsoAutoShapeType.msoShapeActionButtonHelp:
                    return AutoShapeType.ActionButtonHelp;
                case MsoAutoShapeType.msoShapeActionButtonInformation:
                    return AutoShapeType.ActionButtonInformation;
                // The interop member spells "Backor" in lower case. The schema member capitalises
                // it as BackOrPrevious, so a search by exact interop name will not find the schema
                // value.
                case MsoAutoShapeType.msoShapeActionButtonBackorPrevious:
                    return AutoShapeType.ActionButtonBackOrPrevious;
                // Same casing change as the previous case: "Forwardor" in the interop name becomes
                // ForwardOrNext in the schema.
                case MsoAutoShapeType.msoShapeActionButtonForwardorNext:
                    return AutoShapeType.ActionButtonForwardOrNext;
                case MsoAutoShapeType.msoShapeActionButtonBeginning:
                    return AutoShapeType.ActionButtonBeginning;
                case MsoAutoShapeType.msoShapeActionButtonEnd:
                    return AutoShapeType.ActionButtonEnd;
                case MsoAutoShapeType.msoShapeActionButtonReturn:
                    return AutoShapeType.ActionButtonReturn;
                case MsoAutoShapeType.msoShapeActionButtonDocument:
                    return AutoShapeType.ActionButtonDocument;
                case MsoAutoShapeType.msoShapeActionButtonSound:
                    return AutoShapeType.ActionButtonSound;
                case MsoAutoShapeType.msoShapeActionButtonMovie:
                    return AutoShapeType.ActionButtonMovie;
                // Kept as its own schema value rather than sent to Unknown, so callers can
                // separate this reported interop state from values the switch does not recognise
                // at all.
                case MsoAutoShapeType.msoShapeNotPrimitive:
                    return AutoShapeType.NotPrimitive;
                // The mixed sentinel maps to AutoShapeType.Mixed for the same reason as in
                // ConvertShapeType, keeping "several geometries" apart from "unrecognised
                // geometry".
                case MsoAutoShapeType.msoShapeMixed:
                    return AutoShapeType.Mixed;
                case MsoAutoShapeType.msoShapeFoldedCorner:
                    return AutoShapeType.FoldedCorner;
                case MsoAutoShapeType.msoShapeSmileyFace:
                    return AutoShapeType.SmileyFace;
                case MsoAutoShapeType.msoShapeDoubleBracket:
                    return AutoShapeType.DoubleBracket;
                case MsoAutoShapeType.msoShapeDoubleBrace:
                    return AutoShapeType.DoubleBrace;
                case MsoAutoShapeType.msoShapePlaque:
                    return AutoShapeType.Plaque;
                case MsoAutoShapeType.msoShapeLeftBracket:
                    return AutoShapeType.LeftBracket;
                case MsoAutoShapeType.msoShapeRightBracket:
                    return AutoShapeType.RightBracket;
                case MsoAutoShapeType.msoShapeLeftBrace:
                    return AutoShapeType.LeftBrace;
                case MsoAutoShapeType.msoShapeRightBrace:
                    return AutoShapeType.RightBrace;
                case MsoAutoShapeType.msoShapeBentArrow:
                    return AutoShapeType.BentArrow;
                case MsoAutoShapeType.msoShapeUTurnArrow:
                    return AutoShapeType.UTurnArrow;
                case MsoAutoShapeType.msoShapeLeftUpArrow:
                    return AutoShapeType.LeftUpArrow;
                case MsoAutoShapeType.msoShapeBentUpArrow:
                    return AutoShapeType.BentUpArrow;
                case MsoAutoShapeType.msoShapeCurvedRightArrow:
                    return AutoShapeType.CurvedRightArrow;
                case MsoAutoShapeType.msoShapeCurvedLeftArrow:
                    return AutoShapeType.CurvedLeftArrow;
                case MsoAutoShapeType.msoShapeCurvedUpArrow:
                    return AutoShapeType.CurvedUpArrow;
                case MsoAutoShapeType.msoShapeCurvedDownArrow:
                    return AutoShapeType.CurvedDownArrow;
                case MsoAutoShapeType.msoShapeStripedRightArrow:
                    return AutoShapeType.StripedRightArrow;
                case MsoAutoShapeType.msoShapeNotchedRightArrow:
                    return AutoShapeType.NotchedRightArrow;
                case MsoAutoShapeType.msoShapePentagon:
                    return AutoShapeType.Pentagon;
                case MsoAutoShapeType.msoShapeChevron:
                    return AutoShapeType.Chevron;
                case MsoAutoShapeType.msoShapeRightArrowCallout:
                    return AutoShapeType.RightArrowCallout;
                case MsoAutoShapeType.msoShapeLeftArrowCallout:
                    return AutoShapeType.LeftArrowCallout;
                case MsoAutoShapeType.msoShapeUpArrowCallout:
                    return AutoShapeType.UpArrowCallout;
                case MsoAutoShapeType.msoShapeDownArrowCallout:
                    return AutoShapeType.DownArrowCallout;
                case MsoAutoShapeType.msoShapeLeftRightArrowCallout:
                    return AutoShapeType.LeftRightArrowCallout;
                case MsoAutoShapeType.msoShapeUpDownArrowCallout:
                    return AutoShapeType.UpDownArrowCallout;
                case MsoAutoShapeType.msoShapeQuadArrowCallout:
                    return AutoShapeType.QuadArrowCallout;
                case MsoAutoShapeType.msoShapeCircularArrow:
                    return AutoShapeType.CircularArrow;
                case MsoAutoShapeType.msoShapeFlowchartAlternateProcess:
                    return AutoShapeType.FlowchartAlternateProcess;
                case MsoAutoShapeType.msoShapeFlowchartCard:
                    return AutoShapeType.FlowchartCard;
                case MsoAutoShapeType.msoShapeFlowchartStoredData:
                    return AutoShapeType.FlowchartStoredData;
                case MsoAutoShapeType.msoShapeFlowchartSequentialAccessStorage:
                    return AutoShapeType.FlowchartSequentialAccessStorage;
                case MsoAutoShapeType.msoShapeFlowchartDirectAccessStorage:
                    return AutoShapeType.FlowchartDirectAccessStorage;
                // Interop names that start with a digit count, such as msoShape4pointStar, become
                // Star4Point in the schema, because C# identifiers cannot start with a digit. The
                // same pattern applies to the 5, 8, 16, 24 and 32 point stars below and to the 6,
                // 7, 10 and 12 point stars further down.
                case MsoAutoShapeType.msoShape4pointStar:
                    return AutoShapeType.Star4Point;
                case MsoAutoShapeType.msoShape5pointStar:
                    return AutoShapeType.Star5Point;
                case MsoAutoShapeType.msoShape8pointStar:
                    return AutoShapeType.Star8Point;
                case MsoAutoShapeType.msoShape16pointStar:
                    return AutoShapeType.Star16Point;
                case MsoAutoShapeType.msoShape24pointStar:
                    return AutoShapeType.Star24Point;
                case MsoAutoShapeType.msoShape32pointStar:
                    return AutoShapeType.Star32Point;
                case MsoAutoShapeType.msoShapeUpRibbon:
                    return AutoShapeType.UpRibbon;
                case MsoAutoShapeType.msoShapeDownRibbon:
                    return AutoShapeType.DownRibbon;
                case MsoAutoShapeType.msoShapeCurvedUpRibbon:
                    return AutoShapeType.CurvedUpRibbon;
                case MsoAutoShapeType.msoShapeCurvedDownRibbon:
                    return AutoShapeType.CurvedDownRibbon;
                case MsoAutoShapeType.msoShapeVerticalScroll:
                    return AutoShapeType.VerticalScroll;
                case MsoAutoShapeType.msoShapeHorizontalScroll:
                    return AutoShapeType.HorizontalScroll;
                case MsoAutoShapeType.msoShapeWave:
                    return AutoShapeType.Wave;
                case MsoAutoShapeType.msoShapeDoubleWave:
                    return AutoShapeType.DoubleWave;
                case MsoAutoShapeType.msoShapeRectangularCallout:
                    return AutoShapeType.RectangularCallout;
                case MsoAutoShapeType.msoShapeRoundedRectangularCallout:
                    return AutoShapeType.RoundedRectangularCallout;
                case MsoAutoShapeType.msoShapeOvalCallout:
                    return AutoShapeType.OvalCallout;
                case MsoAutoShapeType.msoShapeCloudCallout:
                    return AutoShapeType.CloudCallout;
                // The numbered line callout families below map their trailing digit and suffix
                // straight across. For example, msoShapeLineCallout3AccentBar returns
                // LineCallout3AccentBar.
                case MsoAutoShapeType.msoShapeLineCallout1:
                    return AutoShapeType.LineCallout1;
                case MsoAutoShapeType.msoShapeLineCallout2:
                    return AutoShapeType.LineCallout2;
                case MsoAutoShapeType.msoShapeLineCallout3:
                    return AutoShapeType.LineCallout3;
                case MsoAutoShapeType.msoShapeLineCallout4:
                    return AutoShapeType.LineCallout4;
                case MsoAutoShapeType.msoShapeLineCallout1AccentBar:
                    return AutoShapeType.LineCallout1AccentBar;
                case MsoAutoShapeType.msoShapeLineCallout2AccentBar:
                    return AutoShapeType.LineCallout2AccentBar;
                case MsoAutoShapeType.msoShapeLineCallout3AccentBar:
                    return AutoShapeType.LineCallout3AccentBar;
                case MsoAutoShapeType.msoShapeLineCallout4AccentBar:
                    return AutoShapeType.LineCallout4AccentBar;
                case MsoAutoShapeType.msoShapeLineCallout1NoBorder:
                    return AutoShapeType.LineCallout1NoBorder;
                case MsoAutoShapeType.msoShapeLineCallout2NoBorder:
                    return AutoShapeType.LineCallout2NoBorder;
                case MsoAutoShapeType.msoShapeLineCallout3NoBorder:
                    return AutoShapeType.LineCallout3NoBorder;
                case MsoAutoShapeType.msoShapeLineCallout4NoBorder:
                    return AutoShapeType.LineCallout4NoBorder;
                // The interop spells "Borderand" in lower case. The schema capitalises it as
                // BorderAndAccentBar, and the three following cases follow the same pattern.
                case MsoAutoShapeType.msoShapeLineCallout1BorderandAccentBar:
                    return AutoShapeType.LineCallout1BorderAndAccentBar;
                case MsoAutoShapeType.msoShapeLineCallout2BorderandAccentBar:
                    return AutoShapeType.LineCallout2BorderAndAccentBar;
                case MsoAutoShapeType.msoShapeLineCallout3BorderandAccentBar:
                    return AutoShapeType.LineCallout3BorderAndAccentBar;
                case MsoAutoShapeType.msoShapeLineCallout4BorderandAccentBar:
                    return AutoShapeType.LineCallout4BorderAndAccentBar;
                case MsoAutoShapeType.msoShapeLeftRightRibbon:
                    return AutoShapeType.LeftRightRibbon;
                case MsoAutoShapeType.msoShapeDiagonalStripe:
                    return AutoShapeType.DiagonalStripe;
                case MsoAutoShapeType.msoShapePie:
                    return AutoShapeType.Pie;
                case MsoAutoShapeType.msoShapeNonIsoscelesTrapezoid:
                    return AutoShapeType.NonIsoscelesTrapezoid;
                case MsoAutoShapeType.msoShapeDecagon:
                    return AutoShapeType.Decagon;
                case MsoAutoShapeType.msoShapeHeptagon:
                    return AutoShapeType.Heptagon;
                case MsoAutoShapeType.msoShapeDodecagon:
                    return AutoShapeType.Dodecagon;
                // These star members are listed apart from the earlier star group but use the same
                // StarNPoint naming. For example, msoShape12pointStar returns Star12Point.
                case MsoAutoShapeType.msoShape6pointStar:
                    return AutoShapeType.Star6Point;
                case MsoAutoShapeType.msoShape7pointStar:
                    return AutoShapeType.Star7Point;
                case MsoAutoShapeType.msoShape10pointStar:
                    return AutoShapeType.Star10Point;
                case MsoAutoShapeType.msoShape12pointStar:
                    return AutoShapeType.Star12Point;
                case MsoAutoShapeType.msoShapeRound1Rectangle:
                    return AutoShapeType.Round1Rectangle;
                case MsoAutoShapeType.msoShapeRound2SameRectangle:
                    return AutoShapeType.Round2SameRectangle;
                case MsoAutoShapeType.msoShapeRound2DiagRectangle:
                    return AutoShapeType.Round2DiagRectangle;
                case MsoAutoShapeType.msoShapeSnipRoundRectangle:
                    return AutoShapeType.SnipRoundRectangle;
                case MsoAutoShapeType.msoShapeSnip1Rectangle:
                    return AutoShapeType.Snip1Rectangle;
                case MsoAutoShapeType.msoShapeSnip2SameRectangle:
                    return AutoShapeType.Snip2SameRectangle;
                case MsoAutoShapeType.msoShapeSnip2DiagRectangle:
                    return AutoShapeType.Snip2DiagRectangle;
                case MsoAutoShapeType.msoShapeFrame:
                    return AutoShapeType.Frame;
                case MsoAutoShapeType.msoShapeHalfFrame:
                    return AutoShapeType.HalfFrame;
                case MsoAutoShapeType.msoShapeTear:
                    return AutoShapeType.Tear;
                case MsoAutoShapeType.msoShapeChord:
                    return AutoShapeType.Chord;
                case MsoAutoShapeType.msoShapeCorner:
                    return AutoShapeType.Corner;
                case MsoAutoShapeType.msoShapeMathPlus:
                    return AutoShapeType.MathPlus;
                case MsoAutoShapeType.msoShapeMathMinus:
                    return AutoShapeType.MathMinus;
                case MsoAutoShapeType.msoShapeMathMultiply:
                    return AutoShapeType.MathMultiply;
                case MsoAutoShapeType.msoShapeMathDivide:
                    return AutoShapeType.MathDivide;
                case MsoAutoShapeType.msoShapeMathEqual:
                    return AutoShapeType.MathEqual;
                case MsoAutoShapeType.msoShapeMathNotEqual:
                    return AutoShapeType.MathNotEqual;
                case MsoAutoShapeType.msoShapeCornerTabs:
                    return AutoShapeType.CornerTabs;
                case MsoAutoShapeType.msoShapeSquareTabs:
                    return AutoShapeType.SquareTabs;
                case MsoAutoShapeType.msoShapePlaqueTabs:
                    return AutoShapeType.PlaqueTabs;
                case MsoAutoShapeType.msoShapeGear6:
                    return AutoShapeType.Gear6;
                case MsoAutoShapeType.msoShapeGear9:
                    return AutoShapeType.Gear9;
                case MsoAutoShapeType.msoShapeFunnel:
                    return AutoShapeType.Funnel;
                case MsoAutoShapeType.msoShapePieWedge:
                    return AutoShapeType.PieWedge;
                case MsoAutoShapeType.msoShapeLeftCircularArrow:
                    return AutoShapeType.LeftCircularArrow;
                case MsoAutoShapeType.msoShapeLeftRightCircularArrow:
                    return AutoShapeType.LeftRightCircularArrow;
                case MsoAutoShapeType.msoShapeSwooshArrow:
                    return AutoShapeType.SwooshArrow;
                case MsoAutoShapeType.msoShapeCloud:
                    return AutoShapeType.Cloud;
                case MsoAutoShapeType.msoShapeChartX:
                    return AutoShapeType.ChartX;
                case MsoAutoShapeType.msoShapeChartStar:
                    return AutoShapeType.ChartStar;
                case MsoAutoShapeType.msoShapeChartPlus:
                    return AutoShapeType.ChartPlus;
                case MsoAutoShapeType.msoShapeLineInverse:
                    return AutoShapeType.LineInverse;
                // Any geometry value without a case above, including unnamed numeric values,
                // returns AutoShapeType.Unknown. This keeps a newer or unexpected geometry from
                // interrupting conversion.
                default:
                    return AutoShapeType.Unknown;
            }
        }

        /// <summary>
        /// Maps a placeholder role to the schema PlaceholderType. The PowerPoint interop type is
        /// written with its full namespace because only Microsoft.Office.Core is imported here, and
        /// that namespace does not contain PpPlaceholderType. For example, ppPlaceholderCenterTitle
        /// returns PlaceholderType.CenterTitle. Any value not listed returns
        /// PlaceholderType.Unknown.
        /// </summary>
        internal static PlaceholderType ConvertPlaceholderType(Microsoft.Office.Interop.PowerPoint.PpPlaceholderType placeholderFormatType)
        {
            // Like the other switches, the match is by member name, so the numeric values of
            // PlaceholderType do not have to line up with those of the interop enum.
            switch (placeholderFormatType)
            {
                // The mixed placeholder sentinel is kept as PlaceholderType.Mixed, separate from
                // Unknown, matching how the other converters treat mixed values.
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderMixed:
                    return PlaceholderType.Mixed;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderTitle:
                    return PlaceholderType.Title;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderBody:
                    return PlaceholderType.Body;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderCenterTitle:
                    return PlaceholderType.CenterTitle;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderSubtitle:
                    return PlaceholderType.Subtitle;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderVerticalTitle:
                    return PlaceholderType.VerticalTitle;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderVerticalBody:
                    return PlaceholderType.VerticalBody;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderObject:
                    return PlaceholderType.Object;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderChart:
                    return PlaceholderType.Chart;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderBitmap:
                    return PlaceholderType.Bitmap;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderMediaClip:
                    return PlaceholderType.MediaClip;
                // The schema spells this role out as OrganizationChart, while the interop member
                // uses the shorter OrgChart.
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderOrgChart:
                    return PlaceholderType.OrganizationChart;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderTable:
                    return PlaceholderType.Table;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderSlideNumber:
                    return PlaceholderType.SlideNumber;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderHeader:
                    return PlaceholderType.Header;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderFooter:
                    return PlaceholderType.Footer;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderDate:
                    return PlaceholderType.Date;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderVerticalObject:
                    return PlaceholderType.VerticalObject;
                case Microsoft.Office.Interop.PowerPoint.PpPlaceholderType.ppPlaceholderPicture:
                    return PlaceholderType.Picture;
                // Placeholder roles without a case above return PlaceholderType.Unknown instead of
                // throwing, so an unlisted role still yields a usable value.
                default:
                    return PlaceholderType.Unknown;
            }
        }

        /// <summary>
        /// Unlike the other three converters, this one is declared as an extension method on
        /// MsoConnectorType. It can be called as value.ConvertConnectorType() as well as
        /// ShapeEnumConverter.ConvertConnectorType(value), with the same result either way. The
        /// straight, elbow and curve styles map by name, and for example msoConnectorElbow returns
        /// ConnectorType.Elbow.
        /// </summary>
        internal static ConnectorType ConvertConnectorType(this MsoConnectorType msoType)
        {
            switch (msoType)
            {
                case MsoConnectorType.msoConnectorStraight:
                    return ConnectorType.Straight;
                case MsoConnectorType.msoConnectorElbow:
                    return ConnectorType.Elbow;
                case MsoConnectorType.msoConnectorCurve:
                    return ConnectorType.Curve;
                // The mixed connector sentinel maps to ConnectorType.Mixed, consistent with the
                // Mixed handling in the other three converters.
                case MsoConnectorType.msoConnectorTypeMixed:
                    return ConnectorType.Mixed;
                // Any other value, including an integer cast to MsoConnectorType that matches no
                // case, returns ConnectorType.Unknown.
                default:
                    return ConnectorType.Unknown;
            }
        }
    }
}
