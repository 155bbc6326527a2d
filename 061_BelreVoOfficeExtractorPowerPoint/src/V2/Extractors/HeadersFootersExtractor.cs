/*
 * Builds a schema HeadersFooters from cached header and footer data, filtered and trimmed by a
 * query. The outer method checks the query's compiled Where against the cached object and copies
 * DisplayOnTitleSlide if it is requested. It then calls ExtractHeaderFooter once each for Header,
 * Footer, DateAndTime and SlideNumber, passing the matching sub-query. Any of those four can come
 * back null on its own, because its sub-query is absent or its filter rejects it, without
 * affecting the others.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class HeadersFootersExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.HeadersFooters ExtractHeadersFooters(ICachedHeadersFooters cached, HeadersFootersQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledHeadersFootersWhere filter = CompiledHeadersFootersWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                HeadersFooters populated = new HeadersFooters();
                
                populated.DisplayOnTitleSlide = (query.DisplayOnTitleSlide == true) ? cached.DisplayOnTitleSlide : null;

                populated.Header = ExtractHeaderFooter(cached.Header, query.Header);
                
                populated.Footer = ExtractHeaderFooter(cached.Footer, query.Footer);
                
                populated.DateAndTime = ExtractHeaderFooter(cached.DateAndTime, query.DateAndTime);
                
                populated.SlideNumber = ExtractHeaderFooter(cached.SlideNumber, query.SlideNumber);


                return populated;
            }

            return null;

            
        }

        /// <summary>
        /// Follows the same pattern one level down: it returns null for an absent input or query,
        /// and null when the compiled Where rejects the item. Otherwise it returns a new
        /// HeaderFooter with Text, Visible, UseFormat and Format set only where the matching flag
        /// is true.
        /// </summary>
        private static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.HeaderFooter ExtractHeaderFooter(ICachedHeaderFooter cached, HeaderFooterQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledHeaderFooterWhere filter = CompiledHeaderFooterWhere.From(query.Where);
            if (filter == null || filter.Matches(cached))
            {
                HeaderFooter populated = new HeaderFooter();
                
                // A flag of null counts the same as false, so Text stays null unless it is asked
                // for.
                populated.Text = (query.Text == true) ? cached.Text : null;

                populated.Visible = (query.Visible == true) ? cached.Visible : null;

                populated.UseFormat = (query.UseFormat == true) ? cached.UseFormat : null;

                populated.Format = (query.Format == true) ? cached.Format : null;


                return populated;
            }

            return null;

            
        }
    }
}
