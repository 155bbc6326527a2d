#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using System.Collections.Generic;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedShape interface.
    /// </summary>
    public interface ICachedShape
    {
        /// <summary>
        /// Element (readonly)
        /// Type: Shape (PowerPoint)
        /// </summary>
        Microsoft.Office.Interop.PowerPoint.Shape Element { get; }

        /// <summary>
        /// Checks if Id is not None.
        /// </summary>
        bool TryGetId(out Nullable<int> value);

        /// <summary>
        /// Id (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> Id { get; }

        /// <summary>
        /// Checks if Name is not None.
        /// </summary>
        bool TryGetName(out string value);

        /// <summary>
        /// Name (read-write)
        /// Type: String
        /// </summary>
        string Name { get; }

        /// <summary>
        /// Checks if Height is not None.
        /// </summary>
        bool TryGetHeight(out Nullable<float> value);

        /// <summary>
        /// Height (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Height { get; }

        /// <summary>
        /// Checks if Width is not None.
        /// </summary>
        bool TryGetWidth(out Nullable<float> value);

        /// <summary>
        /// Width (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Width { get; }

        /// <summary>
        /// Checks if Top is not None.
        /// </summary>
        bool TryGetTop(out Nullable<float> value);

        /// <summary>
        /// Top (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Top { get; }

        /// <summary>
        /// Checks if Left is not None.
        /// </summary>
        bool TryGetLeft(out Nullable<float> value);

        /// <summary>
        /// Left (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Left { get; }

        /// <summary>
        /// Checks if Rotation is not None.
        /// </summary>
        bool TryGetRotation(out Nullable<float> value);

        /// <summary>
        /// Rotation (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> Rotation { get; }

        /// <summary>
        /// Checks if ZOrderPosition is not None.
        /// </summary>
        bool TryGetZOrderPosition(out Nullable<int> value);

        /// <summary>
        /// ZOrderPosition (readonly)
        /// Type: Int32
        /// </summary>
        Nullable<int> ZOrderPosition { get; }

        /// <summary>
        /// Checks if AlternativeText is not None.
        /// </summary>
        bool TryGetAlternativeText(out string value);

        /// <summary>
        /// AlternativeText (read-write)
        /// Type: String
        /// </summary>
        string AlternativeText { get; }

        /// <summary>
        /// Checks if Visible is not None.
        /// </summary>
        bool TryGetVisible(out Nullable<bool> value);

        /// <summary>
        /// Visible (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Visible { get; }

        /// <summary>
        /// Checks if HasTextFrame is not None.
        /// </summary>
        bool TryGetHasTextFrame(out Nullable<bool> value);

        /// <summary>
        /// HasTextFrame (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> HasTextFrame { get; }

        /// <summary>
        /// Checks if HasTable is not None.
        /// </summary>
        bool TryGetHasTable(out Nullable<bool> value);

        /// <summary>
        /// HasTable (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> HasTable { get; }

        /// <summary>
        /// Checks if HasChart is not None.
        /// </summary>
        bool TryGetHasChart(out Nullable<bool> value);

        /// <summary>
        /// HasChart (readonly)
        /// Type: Bool
        /// </summary>
        Nullable<bool> HasChart { get; }

        /// <summary>
        /// Checks if HorizontalFlip is not None.
        /// </summary>
        bool TryGetHorizontalFlip(out Nullable<bool> value);

        /// <summary>
        /// HorizontalFlip (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> HorizontalFlip { get; }

        /// <summary>
        /// Checks if VerticalFlip is not None.
        /// </summary>
        bool TryGetVerticalFlip(out Nullable<bool> value);

        /// <summary>
        /// VerticalFlip (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> VerticalFlip { get; }

        /// <summary>
        /// Checks if LockAspectRatio is not None.
        /// </summary>
        bool TryGetLockAspectRatio(out Nullable<bool> value);

        /// <summary>
        /// LockAspectRatio (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> LockAspectRatio { get; }

        /// <summary>
        /// Checks if Locked is not None.
        /// </summary>
        bool TryGetLocked(out Nullable<bool> value);

        /// <summary>
        /// Locked (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> Locked { get; }

        /// <summary>
        /// Checks if Type is not None.
        /// </summary>
        bool TryGetType(out Nullable<ShapeType> value);

        /// <summary>
        /// Type (readonly)
        /// Type: ShapeType
        /// </summary>
        Nullable<ShapeType> Type { get; }

        /// <summary>
        /// Checks if AutoShapeType is not None.
        /// </summary>
        bool TryGetAutoShapeType(out Nullable<AutoShapeType> value);

        /// <summary>
        /// AutoShapeType (read-write)
        /// Type: AutoShapeType
        /// </summary>
        Nullable<AutoShapeType> AutoShapeType { get; }

        /// <summary>
        /// Checks if Table is not None.
        /// </summary>
        bool TryGetTable(out Table value);

        /// <summary>
        /// Table (readonly)
        /// Type: ICachedTable
        /// </summary>
        ICachedTable Table { get; }

        /// <summary>
        /// Checks if TextFrame is not None.
        /// </summary>
        bool TryGetTextFrame(out Microsoft.Office.Interop.PowerPoint.TextFrame2 value);

        /// <summary>
        /// TextFrame (readonly)
        /// Type: ICachedTextFrame
        /// </summary>
        ICachedTextFrame TextFrame { get; }

        /// <summary>
        /// Checks if Fill is not None.
        /// </summary>
        bool TryGetFill(out Microsoft.Office.Interop.PowerPoint.FillFormat value);

        /// <summary>
        /// Fill (readonly)
        /// Type: ICachedFillFormat
        /// </summary>
        ICachedFillFormat Fill { get; }

        /// <summary>
        /// Checks if Border is not None.
        /// </summary>
        bool TryGetBorder(out Microsoft.Office.Interop.PowerPoint.LineFormat value);

        /// <summary>
        /// Border (readonly)
        /// Type: ICachedLineFormat
        /// </summary>
        ICachedLineFormat Border { get; }

        /// <summary>
        /// Checks if Shadow is not None.
        /// </summary>
        bool TryGetShadow(out Microsoft.Office.Interop.PowerPoint.ShadowFormat value);

        /// <summary>
        /// Shadow (readonly)
        /// Type: ICachedShadowFormat
        /// </summary>
        ICachedShadowFormat Shadow { get; }

        /// <summary>
        /// Checks if Glow is not None.
        /// </summary>
        bool TryGetGlow(out GlowFormat value);

        /// <summary>
        /// Glow (readonly)
        /// Type: ICachedGlowFormat
        /// </summary>
        ICachedGlowFormat Glow { get; }

        /// <summary>
        /// Checks if Reflection is not None.
        /// </summary>
        bool TryGetReflection(out ReflectionFormat value);

        /// <summary>
        /// Reflection (readonly)
        /// Type: ICachedReflectionFormat
        /// </summary>
        ICachedReflectionFormat Reflection { get; }

        /// <summary>
        /// Checks if SoftEdge is not None.
        /// </summary>
        bool TryGetSoftEdge(out SoftEdgeFormat value);

        /// <summary>
        /// SoftEdge (readonly)
        /// Type: ICachedSoftEdgeFormat
        /// </summary>
        ICachedSoftEdgeFormat SoftEdge { get; }

        /// <summary>
        /// Checks if PlaceholderFormat is not None.
        /// </summary>
        bool TryGetPlaceholderFormat(out Microsoft.Office.Interop.PowerPoint.PlaceholderFormat value);

        /// <summary>
        /// PlaceholderFormat (readonly)
        /// Type: ICachedPlaceholderFormat
        /// </summary>
        ICachedPlaceholderFormat PlaceholderFormat { get; }

        /// <summary>
        /// Checks if ConnectorFormat is not None.
        /// </summary>
        bool TryGetConnectorFormat(out Microsoft.Office.Interop.PowerPoint.ConnectorFormat value);

        /// <summary>
        /// ConnectorFormat (readonly)
        /// Type: ICachedConnectorFormat
        /// </summary>
        ICachedConnectorFormat ConnectorFormat { get; }

        /// <summary>
        /// Checks if Chart is not None.
        /// </summary>
        bool TryGetChart(out Microsoft.Office.Interop.PowerPoint.Chart value);

        /// <summary>
        /// Chart (readonly)
        /// Type: ICachedChart
        /// </summary>
        ICachedChart Chart { get; }

        /// <summary>
        /// Checks if Callout is not None.
        /// </summary>
        bool TryGetCallout(out Microsoft.Office.Interop.PowerPoint.CalloutFormat value);

        /// <summary>
        /// Callout (readonly)
        /// Type: ICachedCallout
        /// </summary>
        ICachedCallout Callout { get; }

        /// <summary>
        /// Checks if TextEffect is not None.
        /// </summary>
        bool TryGetTextEffect(out Microsoft.Office.Interop.PowerPoint.TextEffectFormat value);

        /// <summary>
        /// TextEffect (readonly)
        /// Type: ICachedTextEffectFormat
        /// </summary>
        ICachedTextEffectFormat TextEffect { get; }

        /// <summary>
        /// Checks if PictureFormat is not None.
        /// </summary>
        bool TryGetPictureFormat(out Microsoft.Office.Interop.PowerPoint.PictureFormat value);

        /// <summary>
        /// PictureFormat (readonly)
        /// Type: ICachedPictureFormat
        /// </summary>
        ICachedPictureFormat PictureFormat { get; }

        /// <summary>
        /// Tags (readonly)
        /// Type: List of ICachedTag
        /// </summary>
        IReadOnlyList<ICachedTag> Tags { get; }

        /// <summary>
        /// Shapes (readonly)
        /// Type: List of ICachedShape
        /// </summary>
        IReadOnlyList<ICachedShape> Shapes { get; }

        /// <summary>
        /// ParentSlide (readonly)
        /// Type: ICachedSlide
        /// </summary>
        ICachedSlide ParentSlide { get; }

        /// <summary>
        /// ParentMaster (readonly)
        /// Type: ICachedMaster
        /// </summary>
        ICachedMaster ParentMaster { get; }

        /// <summary>
        /// ParentCustomLayout (readonly)
        /// Type: ICachedCustomLayout
        /// </summary>
        ICachedCustomLayout ParentCustomLayout { get; }

        /// <summary>
        /// ParentShape (readonly)
        /// Type: ICachedShape
        /// </summary>
        ICachedShape ParentShape { get; }
    }
}
#pragma warning restore CS1591
