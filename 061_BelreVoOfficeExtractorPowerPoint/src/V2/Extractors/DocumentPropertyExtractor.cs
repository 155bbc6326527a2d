using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors;

/// <summary>
/// Transforms interop document properties into filtered .NET schema.
/// </summary>
public static class DocumentPropertyExtractor
{
    /// <summary>
    /// Filters and transforms cached document properties into .NET schema.
    /// </summary>
    /// <param name="cached">Immutable cached document properties from interop.</param>
    /// <param name="query">Query with property selection and filtering.</param>
    /// <returns>Filtered document properties, or null if no properties queried.</returns>
    public static IList<DocumentProperty>? ExtractDocumentProperties(
        IReadOnlyList<ICachedDocumentProperty>? cached,
        DocumentPropertiesQuery? query)
    {
        // A null collection or a null query both yield null rather than an empty list, so callers
        // can tell "not requested" apart from "no matching properties".
        if (cached == null || query == null)
        {
            return null;
        }

        // Compile WHERE clause once for all properties in collection
        var compiledWhere = CompiledDocumentPropertyWhere.From(query.Where);

        // A null compiled filter means no WHERE clause, so every cached property passes; an empty
        // input gives an empty list, not null.
        return cached
            .Where(e => compiledWhere == null || compiledWhere.Matches(e))
            .Select(e => new DocumentProperty
            {
                // Properties: include only if queried
                Name = query.Name == true ? e.Name : null,
                Type = query.Type == true ? e.Type : null,
                StringValue = query.StringValue == true ? e.StringValue : null,
                FloatValue = query.FloatValue == true ? e.FloatValue : null,
                NumberValue = query.NumberValue == true ? e.NumberValue : null,
                BooleanValue = query.BooleanValue == true ? e.BooleanValue : null,
                DateValue = query.DateValue == true ? e.DateValue : null
            })
            .ToList();
    }
}
