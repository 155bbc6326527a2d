using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using CoreSchema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Provides methods to extract a <see cref="ICachedTableStyle"/> into a <see cref="CoreSchema.TableStyle"/>.
    /// </summary>
    public static class TableStyleExtractor
    {
        /// <summary>
        /// Returns null when either argument is null, or when the query's where rejects the style;
        /// otherwise a record holding only the requested values.
        /// </summary>
        internal static CoreSchema.TableStyle ExtractTableStyle(ICachedTableStyle cached, TableStyleQuery query)
        {
            // A null query means the caller asked for nothing, so no record is produced at all,
            // not even an empty one.
            if (cached == null || query == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledTableStyleWhere.From(query.Where);
            // A style that fails the where yields null, the same as a missing style, so callers
            // cannot tell the two apart.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.TableStyle
            {
                Id = query.Id.GetValueOrDefault() ? cached.Id : null,
                Name = query.Name.GetValueOrDefault() ? cached.Name : null
            };
        }
    }
}
