#pragma warning disable CS1591
namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions
{
    using System;
    using Microsoft.Office.Core;
    using Microsoft.Office.Interop.PowerPoint;
    using BelreVo.OfficeExtractor.Core.Schema.Attributes;
    using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
    using BelreVo.OfficeExtractor.Core.Utilities.Object;
    using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Helpers;

    /// <summary>
    /// ICachedParagraphFormat interface.
    /// </summary>
    public interface ICachedParagraphFormat
    {
        /// <summary>
        /// Checks if Alignment is not None.
        /// </summary>
        bool TryGetAlignment(out Nullable<ParagraphAlignment> value);

        /// <summary>
        /// Alignment (read-write)
        /// Type: ParagraphAlignment
        /// </summary>
        Nullable<ParagraphAlignment> Alignment { get; }

        /// <summary>
        /// Checks if SpaceBefore is not None.
        /// </summary>
        bool TryGetSpaceBefore(out Nullable<float> value);

        /// <summary>
        /// SpaceBefore (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> SpaceBefore { get; }

        /// <summary>
        /// Checks if SpaceAfter is not None.
        /// </summary>
        bool TryGetSpaceAfter(out Nullable<float> value);

        /// <summary>
        /// SpaceAfter (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> SpaceAfter { get; }

        /// <summary>
        /// Checks if SpaceWithin is not None.
        /// </summary>
        bool TryGetSpaceWithin(out Nullable<float> value);

        /// <summary>
        /// SpaceWithin (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> SpaceWithin { get; }

        /// <summary>
        /// Checks if IndentLevel is not None.
        /// </summary>
        bool TryGetIndentLevel(out Nullable<int> value);

        /// <summary>
        /// IndentLevel (read-write)
        /// Type: Int32
        /// </summary>
        Nullable<int> IndentLevel { get; }

        /// <summary>
        /// Checks if FirstLineIndent is not None.
        /// </summary>
        bool TryGetFirstLineIndent(out Nullable<float> value);

        /// <summary>
        /// FirstLineIndent (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> FirstLineIndent { get; }

        /// <summary>
        /// Checks if LeftIndent is not None.
        /// </summary>
        bool TryGetLeftIndent(out Nullable<float> value);

        /// <summary>
        /// LeftIndent (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> LeftIndent { get; }

        /// <summary>
        /// Checks if RightIndent is not None.
        /// </summary>
        bool TryGetRightIndent(out Nullable<float> value);

        /// <summary>
        /// RightIndent (read-write)
        /// Type: Single
        /// </summary>
        Nullable<float> RightIndent { get; }

        /// <summary>
        /// Checks if WordWrap is not None.
        /// </summary>
        bool TryGetWordWrap(out Nullable<bool> value);

        /// <summary>
        /// WordWrap (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> WordWrap { get; }

        /// <summary>
        /// Checks if HangingPunctuation is not None.
        /// </summary>
        bool TryGetHangingPunctuation(out Nullable<bool> value);

        /// <summary>
        /// HangingPunctuation (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> HangingPunctuation { get; }

        /// <summary>
        /// Checks if FarEastLineBreakControl is not None.
        /// </summary>
        bool TryGetFarEastLineBreakControl(out Nullable<bool> value);

        /// <summary>
        /// FarEastLineBreakControl (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> FarEastLineBreakControl { get; }

        /// <summary>
        /// Checks if LineRuleBefore is not None.
        /// </summary>
        bool TryGetLineRuleBefore(out Nullable<bool> value);

        /// <summary>
        /// LineRuleBefore (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> LineRuleBefore { get; }

        /// <summary>
        /// Checks if LineRuleAfter is not None.
        /// </summary>
        bool TryGetLineRuleAfter(out Nullable<bool> value);

        /// <summary>
        /// LineRuleAfter (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> LineRuleAfter { get; }

        /// <summary>
        /// Checks if LineRuleWithin is not None.
        /// </summary>
        bool TryGetLineRuleWithin(out Nullable<bool> value);

        /// <summary>
        /// LineRuleWithin (read-write)
        /// Type: Bool
        /// </summary>
        Nullable<bool> LineRuleWithin { get; }

        /// <summary>
        /// Checks if TextDirection is not None.
        /// </summary>
        bool TryGetTextDirection(out Nullable<TextDirection> value);

        /// <summary>
        /// TextDirection (read-write)
        /// Type: TextDirection
        /// </summary>
        Nullable<TextDirection> TextDirection { get; }

        /// <summary>
        /// Checks if BaseLineAlignment is not None.
        /// </summary>
        bool TryGetBaseLineAlignment(out Nullable<BaselineAlignment> value);

        /// <summary>
        /// BaseLineAlignment (read-write)
        /// Type: BaselineAlignment
        /// </summary>
        Nullable<BaselineAlignment> BaseLineAlignment { get; }

        /// <summary>
        /// BulletFormat (readonly)
        /// Type: ICachedBulletFormat
        /// </summary>
        ICachedBulletFormat BulletFormat { get; }
    }
}
#pragma warning restore CS1591
