/*
 * A WPF control that draws one printed page. A layout engine, built from the page setup, batch
 * options, page number and page count, supplies the text blocks and the chart rectangles. Callers
 * read the rectangle sizes to render charts, then hand back the images in the same order. OnRender
 * draws the header, title and footer text, then each non-null image in its rectangle.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using BelreVo.Platform.Application.ICS.Batching;

namespace BelreVo.Platform.Application.ICS.Printing
{
    public class PageElement : UserControl
    {
        public Size PageSize { get; private set; }

        public int PageNumber { get; private set; }

        private PageLayoutEngine LayoutEngine { get; set; }

        private List<ImageSourceInfo> ImageSources { get; set; }

        private class ImageSourceInfo
        {
            public Rect DrawingRect { get; set; }
            public ImageSource Image { get; set; }
        }

        public PageElement(PageSetupInfo pageInfo, BatchOptions batchOptions, int pageNumber, int pageCount)
        {
            PageNumber = pageNumber;
            PageSize = pageInfo.PageSize;
            LayoutEngine = new PageLayoutEngine(batchOptions, pageInfo, pageNumber, pageCount);

            // There is one slot per payload rectangle, in the engine's order, and that order is
            // what GetImageSizes and SetImageSources share.
            ImageSources = LayoutEngine.GetPayloadRects()
                .Select(r => new ImageSourceInfo { DrawingRect = r })
                .ToList();
        }

        public IEnumerable<Size> GetImageSizes()
        {
            return ImageSources.Select(imi => imi.DrawingRect.Size);
        }

        public void SetImageSources(IList<ImageSource> images)
        {
            // The list must match slot for slot, with null entries allowed: for example, three
            // rectangles need exactly three entries. A null list throws from Count() before this
            // check is reached.
            if (images.Count() != ImageSources.Count())
            {
                throw new ArgumentException("Must provide all requested images.");
            }

            for (int i = 0; i < ImageSources.Count(); ++i)
            {
                ImageSources[i].Image = images[i];
            }
        }

        protected override void OnRender(DrawingContext dc)
        {
            // Union drops duplicate text blocks by default equality, so a block that appears in
            // more than one group is drawn once.
            foreach (var textBlock in LayoutEngine.HeaderBlocks
                .Union(LayoutEngine.TitleBlocks)
                .Union(LayoutEngine.FooterBlocks))
            {
                dc.DrawText(textBlock.Text, textBlock.Origin);
            }

            foreach (var imageInfo in ImageSources)
            {
                if (imageInfo.Image != null)
                {
                    dc.DrawImage(imageInfo.Image, imageInfo.DrawingRect);
                }
            }
        }
    }
}
