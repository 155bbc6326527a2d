using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Predicates;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
/// <summary>
/// A where clause for the document's page setup.
/// </summary>
public class PageSetupWhere : IQueryNode
{
    /// <summary>
    /// A predicate for <see cref="IPageSetup.FirstSlideNumber"/>.
    /// </summary>
    public IntPredicate? FirstSlideNumber { get; set; }

    /// <summary>
    /// A predicate for <see cref="IPageSetup.SlideWidth"/>.
    /// </summary>
    public FloatPredicate? SlideWidth { get; set; }

    /// <summary>
    /// A predicate for <see cref="IPageSetup.SlideHeight"/>.
    /// </summary>
    public FloatPredicate? SlideHeight { get; set; }

    /// <summary>
    /// A predicate for <see cref="IPageSetup.SlideSize"/>.
    /// </summary>
    public StringPredicate? SlideSize { get; set; }

    /// <summary>
    /// A predicate for <see cref="IPageSetup.SlideOrientation"/>.
    /// </summary>
    public StringPredicate? SlideOrientation { get; set; }

    /// <summary>
    /// A predicate for <see cref="IPageSetup.NotesOrientation"/>.
    /// </summary>
    public StringPredicate? NotesOrientation { get; set; }

    /// <summary>
    /// An array of where clauses to 'or' together.
    /// </summary>
    [JsonProperty("$or")]
    public PageSetupWhere[]? Or { get; set; }

    /// <summary>
    /// An array of where clauses to 'and' together.
    /// </summary>
    [JsonProperty("$and")]
    public PageSetupWhere[]? And { get; set; }

    /// <summary>
    /// A where clause to 'not'.
    /// </summary>
    [JsonProperty("$not")]
    public PageSetupWhere? Not { get; set; }

    /// <summary>
    /// Node properties that do not belong to any recognized properties.
    /// </summary>
    [JsonExtensionData]
    public Dictionary<string, JToken>? UnknownProperties { get; set; }

    // IQueryNode
    IEnumerable<(string, IQueryNode)> IQueryNode.GetChildren()
    {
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
