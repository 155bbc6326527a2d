using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using CoreSchema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Provides methods to extract a set of <see cref="ICachedRun"/> into a set of appropriate <see cref="CoreSchema.Run"/>.
    /// </summary>
    public static class RunsExtractor
    {
        /// <summary>
        /// Returns null rather than an empty list when the query or the runs are null, so null
        /// means not requested and empty means nothing matched.
        /// </summary>
        public static IList<CoreSchema.Run> ExtractRuns(IReadOnlyList<ICachedRun> runs, RunsQuery query)
        {
            if (query == null)
            {
                return null;
            }

            // Checked after the query so a missing query gives null even when runs exist.
            if (runs == null)
            {
                return null;
            }

            // create a where query matcher (if a where was specified)
            var where = CompiledRunWhere.From(query.Where);
            // Runs that fail the where are skipped, so output positions need not equal source
            // positions; use Index to recover the original position.
            var extracted = new List<CoreSchema.Run>();

            // iterate over each run, extracting into the output list if needed
            for (var i = 0; i < runs.Count; i++)
            {
                // if where was present, but does not match the index value; exclude this from the extraction
                if (where != null && !where.MatchesIndex(i))
                {
                    // The index test runs before the run is read, so excluded positions never
                    // touch the cached item.
                    continue;
                }

                // i is the run's position in the source list and is what Index reports, e.g. a
                // match at i = 3 gives Index 3 even if it is the first output item.
                var cached = runs[i];

                // if where was present, but it specified a where query that excludes this run value; exclude it from the extraction
                if (where != null && !where.Matches(cached))
                {
                    continue;
                }

                // Parent paragraph and parent frame are extracted per run, so several runs in one
                // paragraph each carry their own copy of the parent record.
                extracted.Add(new CoreSchema.Run
                {
                    Text = query.Text.GetValueOrDefault() ? cached.Text : null,
                    Start = query.Start.GetValueOrDefault() ? cached.Start : null,
                    Length = query.Length.GetValueOrDefault() ? cached.Length : null,
                    Index = query.Index.GetValueOrDefault() ? i : (int?) null,
                    BoundLeft = query.BoundLeft.GetValueOrDefault() ? cached.BoundLeft : null,
                    BoundTop = query.BoundTop.GetValueOrDefault() ? cached.BoundTop : null,
                    BoundHeight = query.BoundHeight.GetValueOrDefault() ? cached.BoundHeight : null,
                    BoundWidth = query.BoundWidth.GetValueOrDefault() ? cached.BoundWidth : null,

                    RunFormat = ExtractRunFormat(cached.RunFormat, query.RunFormat),
                    ParentParagraph = ParagraphsExtractor.ExtractParagraph(cached.ParentParagraph, query.ParentParagraph),
                    ParentTextFrame = TextFrameExtractor.ExtractTextFrame(cached.ParentTextFrame, query.ParentTextFrame)
                });
            }

            // May be empty when every run is filtered out.
            return extracted;
        }

        /// <summary>
        /// Nested font data is produced only when query.Font is set; a null font sub-query yields a
        /// null Font.
        /// </summary>
        internal static CoreSchema.RunFormat ExtractRunFormat(ICachedRunFormat cached, RunFormatQuery query)
        {
            if (query == null || cached == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledRunFormatWhere.From(query.Where);
            // A format rejected by the where nulls RunFormat but the run itself is still added to
            // the output.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.RunFormat
            {
                LanguageID = query.LanguageID.GetValueOrDefault() ? cached.LanguageID : null,
                Font = ExtractFont(cached.Font, query.Font)
            };
        }

        /// <summary>
        /// Nested fill, glow, shadow and colour parts each apply their own sub-query and where, so
        /// any one of them can be null while the font is present.
        /// </summary>
        internal static CoreSchema.Font ExtractFont(ICachedFont cached, FontQuery query)
        {
            // Null arguments give null, which is how an unrequested Font or a run without a font
            // is represented.
            if (query == null || cached == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledFontWhere.From(query.Where);
            // Rejecting the font removes all its nested formats as well, since they are only built
            // after this check.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.Font
            {
                Name = query.Name.GetValueOrDefault() ? cached.Name : null,
                NameFarEast = query.NameFarEast.GetValueOrDefault() ? cached.NameFarEast : null,
                NameComplexScript = query.NameComplexScript.GetValueOrDefault() ? cached.NameComplexScript : null,
                Size = query.Size.GetValueOrDefault() ? cached.Size : null,
                Bold = query.Bold.GetValueOrDefault() ? cached.Bold : null,
                Italic = query.Italic.GetValueOrDefault() ? cached.Italic : null,
                Underline = query.Underline.GetValueOrDefault() ? cached.Underline : null,
                UnderlineStyle = query.UnderlineStyle.GetValueOrDefault() ? cached.UnderlineStyle : null,
                Superscript = query.Superscript.GetValueOrDefault() ? cached.Superscript : null,
                Subscript = query.Subscript.GetValueOrDefault() ? cached.Subscript : null,
                StrikeThrough = query.StrikeThrough.GetValueOrDefault() ? cached.StrikeThrough : null,
                DoubleStrikeThrough = query.DoubleStrikeThrough.GetValueOrDefault() ? cached.DoubleStrikeThrough : null,
                SmallCaps = query.SmallCaps.GetValueOrDefault() ? cached.SmallCaps : null,
                AllCaps = query.AllCaps.GetValueOrDefault() ? cached.AllCaps : null,

                Fill = FillFormatExtractor.ExtractFillFormat(cached.Fill, query.Fill),
                Glow = GlowFormatExtractor.ExtractGlowFormat(cached.Glow, query.Glow),
                Shadow = ShadowFormatExtractor.ExtractShadowFormat(cached.Shadow, query.Shadow),
                UnderlineColor = ColorFormatExtractor.ExtractColorFormat(cached.UnderlineColor, query.UnderlineColor),
                Highlight = ColorFormatExtractor.ExtractColorFormat(cached.Highlight, query.Highlight)
            };
        }
    }
}
