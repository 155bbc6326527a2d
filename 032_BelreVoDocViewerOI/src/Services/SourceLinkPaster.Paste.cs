using System;
using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;

namespace BelreVo.DocViewerOI.Services
{
    internal partial class SourceLinkPaster
    {
        /// <summary>
        /// Pastes the doc viewer's clipboard content from the active cell down, one item a cell: the item's
        /// text shows, and its source link is the cell's hyperlink.
        /// </summary>
        public void Paste()
        {
            var clipboard = JsonConvert.DeserializeObject<DocViewerClipboardContent>(_clipboardContent.GetText() ?? "");
            if (clipboard?.Content == null)
            {
                throw new InvalidOperationException("The clipboard holds no doc viewer content.");
            }

            Range cell = _excelApplication.ActiveCell;
            foreach (var item in clipboard.Content)
            {
                cell.Value2 = item.Text;
                var sourceLink = item.AdditionalInfo?.SourceLink;
                if (!string.IsNullOrEmpty(sourceLink))
                {
                    cell.Worksheet.Hyperlinks.Add(cell, sourceLink, TextToDisplay: item.Text);
                }

                cell = cell.get_Offset(1, 0);
            }
        }
    }
}
