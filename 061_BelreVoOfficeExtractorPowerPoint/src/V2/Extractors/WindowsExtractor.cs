using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.Core.Diagnostics;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class WindowsExtractor
    {
        /// <summary>
        /// Extracts window information from a collection of cached PowerPoint windows based on the provided query with LINQ filtering.
        /// </summary>
        /// <param name="cached">A read-only list of cached <see cref="ICachedWindow"/> objects representing PowerPoint windows to extract information from.</param>
        /// <param name="query">The <see cref="WindowsQuery"/> specifying which window properties to extract.</param>
        /// <returns>A list of <see cref="Window"/> objects containing the extracted window information.</returns>
        public static IList<Window> ExtractWindows(
            IReadOnlyList<ICachedWindow> cached,
            WindowsQuery query)
        {

            // A null list and a null query both give null; an empty list gives an empty list.
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledWindowWhere compiledWhere = CompiledWindowWhere.From(query.Where);

            // The where clause is compiled once, outside the lambda, so it is not rebuilt for each
            // window.
            return cached.Where(w => compiledWhere == null || compiledWhere.Matches(w))
                        .Select(w => new Window()
                        {
                            Active = query.Active == true ? w.Active : (bool?)null,
                            Caption = query.Caption == true ? w.Caption : null,
                            WindowState = query.WindowState == true ? w.WindowState : (Core.Schema.Enums.WindowState?)null,
                            Width = query.Width == true ? w.Width : (float?)null,
                            Height = query.Height == true ? w.Height : (float?)null,
                            Top = query.Top == true ? w.Top : (float?)null,
                            Left = query.Left == true ? w.Left : (float?)null,
                            View = ViewExtractor.ExtractView(w.View, query.View)
                        })
                        .ToList();
        }
    }
}
