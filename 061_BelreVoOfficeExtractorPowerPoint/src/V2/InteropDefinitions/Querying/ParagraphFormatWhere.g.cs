using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
/// <summary>
/// A where clause for a paragraph format instance.
/// </summary>
public class ParagraphFormatWhere : IQueryNode
{
    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.Alignment"/>.
    /// </summary>
    public StringPredicate? Alignment { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.SpaceBefore"/>.
    /// </summary>
    public FloatPredicate? SpaceBefore { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.SpaceAfter"/>.
    /// </summary>
    public FloatPredicate? SpaceAfter { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.SpaceWithin"/>.
    /// </summary>
    public FloatPredicate? SpaceWithin { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.IndentLevel"/>.
    /// </summary>
    public IntPredicate? IndentLevel { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.FirstLineIndent"/>.
    /// </summary>
    public FloatPredicate? FirstLineIndent { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.LeftIndent"/>.
    /// </summary>
    public FloatPredicate? LeftIndent { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.RightIndent"/>.
    /// </summary>
    public FloatPredicate? RightIndent { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.WordWrap"/>.
    /// </summary>
    public BoolPredicate? WordWrap { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.HangingPunctuation"/>.
    /// </summary>
    public BoolPredicate? HangingPunctuation { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.FarEastLineBreakControl"/>.
    /// </summary>
    public BoolPredicate? FarEastLineBreakControl { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.LineRuleBefore"/>.
    /// </summary>
    public BoolPredicate? LineRuleBefore { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.LineRuleAfter"/>.
    /// </summary>
    public BoolPredicate? LineRuleAfter { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.LineRuleWithin"/>.
    /// </summary>
    public BoolPredicate? LineRuleWithin { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.TextDirection"/>.
    /// </summary>
    public StringPredicate? TextDirection { get; set; }

    /// <summary>
    /// A predicate for <see cref="IParagraphFormat.BaseLineAlignment"/>.
    /// </summary>
    public StringPredicate? BaseLineAlignment { get; set; }

    /// <summary>
    /// A where clause for <see cref="IParagraphFormat.BulletFormat"/>.
    /// </summary>
    public BulletFormatWhere? BulletFormat { get; set; }

    /// <summary>
    /// An array of where clauses to 'or' together.
    /// </summary>
    [JsonProperty("$or")]
    public ParagraphFormatWhere[]? Or { get; set; }

    /// <summary>
    /// An array of where clauses to 'and' together.
    /// </summary>
    [JsonProperty("$and")]
    public ParagraphFormatWhere[]? And { get; set; }

    /// <summary>
    /// A where clause to 'not'.
    /// </summary>
    [JsonProperty("$not")]
    public ParagraphFormatWhere? Not { get; set; }

    /// <summary>
    /// Node properties that do not belong to any recognized properties.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    // IQueryNode
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
        if (BulletFormat is not null)
        {
            yield return ("bulletFormat", BulletFormat);
        }

        if (Or is not null)
        {
            for (int i = 0; i < Or.Length; ++i)
            {
                if (Or[i] is not null)
                {
                    yield return ($"$or[{i}]", Or[i]);
                }
            }
        }

        if (And is not null)
        {
            for (int i = 0; i < And.Length; ++i)
            {
                if (And[i] is not null)
                {
                    yield return ($"$and[{i}]", And[i]);
                }
            }
        }

        if (Not is not null)
        {
            yield return ("$not", Not);
        }
    }
}
