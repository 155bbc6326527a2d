/*
 * Builds output paragraphs, paragraph formats and bullet formats from cached text data, guided by
 * a query tree. At each level the code returns null for a null input or query, compiles the
 * query's where clause and drops the item if the clause rejects it. It then copies each field
 * whose query flag is true and leaves the rest null. ExtractParagraphs walks a list and numbers
 * paragraphs by list position, while ExtractParagraph takes one paragraph and uses its cached
 * index; both build through BuildParagraph. Runs, run formats, bullet fonts and the parent text
 * frame are passed on to RunsExtractor and TextFrameExtractor.
 */
using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ParagraphsExtractor
    {
        /// <summary>
        /// Returns null when either argument is null, otherwise a list that may be empty.
        /// </summary>
        public static IList<Paragraph> ExtractParagraphs(
            IReadOnlyList<ICachedParagraph> paragraphs,
            ParagraphsQuery paragraphsQuery)
        {
            if (paragraphsQuery == null) return null;
            if (paragraphs == null) return null;

            CompiledParagraphWhere compiledWhere = CompiledParagraphWhere.From(paragraphsQuery.Where);

            List<Paragraph> result = new List<Paragraph>();

            // The index test runs before the cached paragraph is read, so Matches is never called
            // for a position that MatchesIndex rejects. For example, with three paragraphs where
            // only index 1 passes MatchesIndex, positions 0 and 2 are skipped, and paragraph 1 is
            // kept only if Matches also accepts it.
            for (int i = 0; i < paragraphs.Count; ++i)
            {
                if (compiledWhere == null || compiledWhere.MatchesIndex(i))
                {
                    ICachedParagraph cached = paragraphs[i];

                    if (compiledWhere == null || compiledWhere.Matches(cached))
                    {
                        // The loop counter is passed as the index, so the reported Index is the
                        // zero-based position in the input list, not cached.Index.
                        result.Add(BuildParagraph(cached, paragraphsQuery, i));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Both paragraph entry points use this builder. It reports index only when query.Index is
        /// true, and a flag left null counts as false, so its field stays null.
        /// </summary>
        private static Paragraph BuildParagraph(ICachedParagraph cached, ParagraphsQuery query, int? index)
        {
            Paragraph paragraph = new Paragraph();

            paragraph.Text = query.Text.GetValueOrDefault() ? cached.Text : null;
            paragraph.Start = query.Start.GetValueOrDefault() ? cached.Start : null;
            paragraph.Length = query.Length.GetValueOrDefault() ? cached.Length : null;
            paragraph.Index = query.Index.GetValueOrDefault() ? index : null;
            paragraph.BoundLeft = query.BoundLeft.GetValueOrDefault() ? cached.BoundLeft : null;
            paragraph.BoundTop = query.BoundTop.GetValueOrDefault() ? cached.BoundTop : null;
            paragraph.BoundHeight = query.BoundHeight.GetValueOrDefault() ? cached.BoundHeight : null;
            paragraph.BoundWidth = query.BoundWidth.GetValueOrDefault() ? cached.BoundWidth : null;

            // ExtractParagraphFormat returns null when its sub-query or cached value is null, so
            // leaving out that sub-query leaves ParagraphFormat null.
            paragraph.ParagraphFormat = ExtractParagraphFormat(cached.ParagraphFormat, query.ParagraphFormat);
            paragraph.DefaultRunFormat = RunsExtractor.ExtractRunFormat(cached.DefaultRunFormat, query.DefaultRunFormat);
            paragraph.Runs = RunsExtractor.ExtractRuns(cached.Runs, query.Runs);
            paragraph.ParentTextFrame = TextFrameExtractor.ExtractTextFrame(cached.ParentTextFrame, query.ParentTextFrame);

            return paragraph;
        }

        /// <summary>
        /// Works on a single paragraph. Unlike ExtractParagraphs, it applies Matches but never
        /// MatchesIndex, and it reports cached.Index rather than a list position. It returns null
        /// for null input or a rejected paragraph.
        /// </summary>
        internal static Paragraph ExtractParagraph(ICachedParagraph cached, ParagraphsQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledParagraphWhere compiledWhere = CompiledParagraphWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            return BuildParagraph(cached, query, cached.Index);
        }

        /// <summary>
        /// Returns null when either argument is null or the where clause rejects the format.
        /// </summary>
        internal static ParagraphFormat ExtractParagraphFormat(ICachedParagraphFormat cached, ParagraphFormatQuery query)
        {
            if (query == null || cached == null) return null;

            CompiledParagraphFormatWhere compiledWhere = CompiledParagraphFormatWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            // The casts on null give each conditional an explicit nullable result type that
            // matches the target property.
            return new ParagraphFormat
            {
                Alignment = query.Alignment.GetValueOrDefault() ? cached.Alignment : null,
                SpaceBefore = query.SpaceBefore.GetValueOrDefault() ? cached.SpaceBefore : null,
                SpaceAfter = query.SpaceAfter.GetValueOrDefault() ? cached.SpaceAfter : null,
                SpaceWithin = query.SpaceWithin.GetValueOrDefault() ? cached.SpaceWithin : null,
                IndentLevel = query.IndentLevel.GetValueOrDefault() ? cached.IndentLevel : null,
                FirstLineIndent = query.FirstLineIndent.GetValueOrDefault() ? cached.FirstLineIndent : null,
                LeftIndent = query.LeftIndent.GetValueOrDefault() ? cached.LeftIndent : null,
                RightIndent = query.RightIndent.GetValueOrDefault() ? cached.RightIndent : null,
                WordWrap = query.WordWrap.GetValueOrDefault() ? cached.WordWrap : (bool?) null,
                HangingPunctuation = query.HangingPunctuation.GetValueOrDefault() ? cached.HangingPunctuation : (bool?) null,
                FarEastLineBreakControl = query.FarEastLineBreakControl.GetValueOrDefault() ? cached.FarEastLineBreakControl : (bool?) null,
                LineRuleBefore = query.LineRuleBefore.GetValueOrDefault() ? cached.LineRuleBefore : (bool?) null,
                LineRuleAfter = query.LineRuleAfter.GetValueOrDefault() ? cached.LineRuleAfter : (bool?) null,
                LineRuleWithin = query.LineRuleWithin.GetValueOrDefault() ? cached.LineRuleWithin : (bool?) null,
                TextDirection = query.TextDirection.GetValueOrDefault() ? cached.TextDirection: (TextDirection?) null,
                BaseLineAlignment = query.BaseLineAlignment.GetValueOrDefault() ? cached.BaseLineAlignment : (BaselineAlignment?) null,
                BulletFormat = ExtractBulletFormat(cached.BulletFormat, query.BulletFormat)
            };
        }

        /// <summary>
        /// Bullet formats follow the same rules one level down: a null input, a null query or a
        /// rejected where clause yields null. Font is handed to RunsExtractor.ExtractFont together
        /// with the bullet's font sub-query.
        /// </summary>
        private static BulletFormat ExtractBulletFormat(ICachedBulletFormat cached, BulletFormatQuery query)
        {
            if (cached == null || query == null) return null;

            CompiledBulletFormatWhere compiledWhere = CompiledBulletFormatWhere.From(query.Where);

            if (compiledWhere != null && compiledWhere.Matches(cached) == false) return null;

            return new BulletFormat
            {
                Type = query.Type.GetValueOrDefault() ? cached.Type : (BulletType?) null,
                Character = query.Character.GetValueOrDefault() ? cached.Character : (int?) null,
                CharacterString = query.CharacterString.GetValueOrDefault() ? cached.CharacterString : null,
                Number = query.Number.GetValueOrDefault() ? cached.Number : (int?) null,
                RelativeSize = query.RelativeSize.GetValueOrDefault() ? cached.RelativeSize : null,
                UseTextColor = query.UseTextColor.GetValueOrDefault() ? cached.UseTextColor : (bool?) null,
                UseTextFont = query.UseTextFont.GetValueOrDefault() ? cached.UseTextFont : (bool?) null,
                StartValue = query.StartValue.GetValueOrDefault() ? cached.StartValue : (int?) null,
                Style = query.Style.GetValueOrDefault() ? cached.Style : (NumberedBulletStyle?) null,
                Visible = query.Visible.GetValueOrDefault() ? cached.Visible : (bool?) null,
                Font = RunsExtractor.ExtractFont(cached.Font, query.Font)
            };
        }
    }
}
