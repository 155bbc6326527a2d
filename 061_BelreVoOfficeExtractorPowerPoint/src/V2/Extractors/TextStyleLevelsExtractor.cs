using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class TextStyleLevelsExtractor
    {
        /// <summary>
        /// Extracts the cached text style levels and filters them using a LINQ where query.
        ///
        /// Uses the cached levels count as the iteration bound.
        /// </summary>
        /// <param name="cached">The cached text style to extract levels from.</param>
        /// <param name="query">The levels query that describes fields and optional where.</param>
        /// <returns>The list of extracted text style levels, or null if the query is null.</returns>
        public static IList<TextStyleLevel> ExtractLevels(ICachedTextStyle cached, TextStyleLevelsQuery query)
        {
            // Only a null query is checked here; a null cached text style throws on the next line.
            if (query == null)
            {
                return null;
            }

            // A null or non-positive level count yields an empty list, not null.
            int lvlCount = cached.LevelsCount ?? 0;

            if (lvlCount <= 0)
            {
                return new List<TextStyleLevel>();
            }

            CompiledTextStyleLevelWhere compiledWhere = CompiledTextStyleLevelWhere.From(query.Where);
            List<TextStyleLevel> levels = new List<TextStyleLevel>();

            // Levels are requested by one-based index, so a count of 5 asks for indexes 1 through
            // 5.
            for (int i = 1; i <= lvlCount; i++)
            {
                // An index the cache cannot supply, or supplies as null, is skipped silently, so
                // the result can be shorter than the count.
                if (cached.TryGetLevels(i, out ICachedTextStyleLevel level) && level != null)
                {
                    if (compiledWhere == null || compiledWhere.Matches(level))
                    {
                        levels.Add(BuildTextStyleLevel(level, query));
                    }
                }
            }
            
            return levels;
        }

        /// <summary>
        /// Builds a <see cref="TextStyleLevel"/> from a cached text style level.
        /// </summary>
        /// <param name="cached">The cached text style level data.</param>
        /// <param name="query">The text style level query describing which fields to extract.</param>
        /// <returns>A populated <see cref="TextStyleLevel"/> schema object.</returns>
        private static TextStyleLevel BuildTextStyleLevel(ICachedTextStyleLevel cached, TextStyleLevelsQuery query)
        {
            return new TextStyleLevel()
            {
                Level = query.Level == true ? cached.Level : (int?)null,
                ParagraphFormat = ParagraphsExtractor.ExtractParagraphFormat(cached.ParagraphFormat, query.ParagraphFormat),
                Font = RunsExtractor.ExtractFont(cached.Font, query.Font)
            };
        }
    }
}
