using System.Collections.Generic;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;
using CoreSchema = BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    /// <summary>
    /// Provides methods to extract a <see cref="ICachedTextFrame"/> into a <see cref="CoreSchema.TextFrame"/>.
    /// </summary>
    public static class TextFrameExtractor
    {
        /// <summary>
        /// Builds a text frame record, recursing into format, default formats, paragraphs and
        /// parent shape; each nested part is null unless its own sub-query is present.
        /// </summary>
        internal static CoreSchema.TextFrame ExtractTextFrame(ICachedTextFrame cached, TextFrameQuery query)
        {
            // Null cached or null query short-circuits before any nested extraction, so no child
            // or parent lookups happen for a skipped frame.
            if (cached == null || query == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledTextFrameWhere.From(query.Where);
            // The frame's own where is checked first; a rejected frame drops its whole subtree,
            // including paragraphs and parent shape.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.TextFrame
            {
                Text = query.Text.GetValueOrDefault() ? cached.Text : null,
                HasText = query.HasText.GetValueOrDefault() ? cached.HasText : null,
                Length = query.Length.GetValueOrDefault() ? cached.Length : null,
                LanguageID = query.LanguageID.GetValueOrDefault() ? cached.LanguageID : null,
                TextFrameFormat = ExtractTextFrameFormat(cached.TextFrameFormat, query.TextFrameFormat),
                DefaultParagraphFormat = ParagraphsExtractor.ExtractParagraphFormat(cached.DefaultParagraphFormat, query.DefaultParagraphFormat),
                DefaultRunFormat = RunsExtractor.ExtractRunFormat(cached.DefaultRunFormat, query.DefaultRunFormat),
                // note: filtering for this is done deeper within the method, where the node would explicitly be excluded before collecting its children
                Paragraphs = ParagraphsExtractor.ExtractParagraphs(cached.Paragraphs, query.Paragraphs),
                // note: filtering for this is done at the end of the method, where the node would be excluded from the final output
                ParentShape = ShapeExtractor.ExtractShape(cached.ParentShape, query.ParentShape)
            };
        }

        /// <summary>
        /// Copies only flagged fields; a flag that is null or false leaves the field null, so an
        /// unrequested value and an absent one look the same.
        /// </summary>
        internal static CoreSchema.TextFrameFormat ExtractTextFrameFormat(ICachedTextFrameFormat cached, TextFrameFormatQuery query)
        {
            // Reached with a null query whenever the frame query did not ask for TextFrameFormat,
            // which is the normal way a nested part is skipped.
            if (cached == null || query == null)
            {
                return null;
            }

            // if the query's where matcher is present (not null) and it does not match the cached value, we should exclude it from the results
            var where = CompiledTextFrameFormatWhere.From(query.Where);
            // A format rejected by the where only nulls TextFrameFormat; the owning text frame
            // record is still returned.
            if (where != null && !where.Matches(cached))
            {
                return null;
            }

            // once we know this cached item matches the query where criteria, time to return the requested values
            return new CoreSchema.TextFrameFormat
            {
                AutoSize = query.AutoSize.GetValueOrDefault() ? cached.AutoSize : null,
                MarginBottom = query.MarginBottom.GetValueOrDefault() ? cached.MarginBottom : null,
                MarginLeft = query.MarginLeft.GetValueOrDefault() ? cached.MarginLeft : null,
                MarginRight = query.MarginRight.GetValueOrDefault() ? cached.MarginRight : null,
                MarginTop = query.MarginTop.GetValueOrDefault() ? cached.MarginTop : null,
                Orientation = query.Orientation.GetValueOrDefault() ? cached.Orientation : null,
                VerticalAnchor = query.VerticalAnchor.GetValueOrDefault() ? cached.VerticalAnchor : null,
                WordWrap = query.WordWrap.GetValueOrDefault() ? cached.WordWrap : null,
                BoundLeft = query.BoundLeft.GetValueOrDefault() ? cached.BoundLeft : null,
                BoundTop = query.BoundTop.GetValueOrDefault() ? cached.BoundTop : null,
                BoundHeight = query.BoundHeight.GetValueOrDefault() ? cached.BoundHeight : null,
                BoundWidth = query.BoundWidth.GetValueOrDefault() ? cached.BoundWidth : null
            };
        }
    }
}
