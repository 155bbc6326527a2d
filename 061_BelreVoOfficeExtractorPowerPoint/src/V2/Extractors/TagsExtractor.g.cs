using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    using Core = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
    public static class TagsExtractor
    {
        public static IList<Core.Tag> ExtractTags(IReadOnlyList<ICachedTag> cached, TagsQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            var compiledWhere = CompiledTagWhere.From(query.Where);
            return cached.Where(t => compiledWhere == null || compiledWhere.Matches(t)).Select(t => new Core.Tag
            {
                Name = query.Name == true ? t.Name : null,
                Value = query.Value == true ? t.Value : null,
            }).ToList();
        }
    }
}
