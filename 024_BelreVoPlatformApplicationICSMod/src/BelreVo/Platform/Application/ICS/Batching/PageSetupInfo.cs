/*
 * Describes a printable page by its size, the imageable rectangle inside it and a resolution that
 * defaults to 300. PageSize is fixed after construction, while the imageable area and resolution
 * can still be set. ChangePageSize and With both build new instances rather than altering the one
 * passed in, but only With keeps the old imageable area.
 */
using System;
using System.Diagnostics.Contracts;
using System.Printing;
using System.Windows;

namespace BelreVo.Platform.Application.ICS.Batching
{
    public class PageSetupInfo
    {
        public Size PageSize { get; private set; }
        public Rect PageImageableArea { get; set; }

        public int PageResolution { get; set; }
        public static int DefaultPageResolution { get; } = 300;

        /// <summary>
        /// The imageable area becomes the whole page placed at the origin, so a page of 816 by 1056
        /// gets the area (0,0,816,1056).
        /// </summary>
        public PageSetupInfo(Size pageSize)
            : this(pageSize, new Rect(pageSize), DefaultPageResolution)
        { }

        public PageSetupInfo(Size pageSize, Rect pageImageableArea, int pageResolution)
        {
            PageSize = pageSize;
            PageImageableArea = pageImageableArea;
            PageResolution = pageResolution;
        }

        /// <summary>
        /// The same instance is returned on every access, so setting its public properties changes
        /// it for every caller.
        /// </summary>
        private static readonly PageSetupInfo _northAmericaLetter = new PageSetupInfo(new Size(816, 1056));

        public static PageSetupInfo NorthAmericaLetter => _northAmericaLetter;

        public override string ToString()
        {
            var printerSettingsContents = new System.Text.StringBuilder();
            printerSettingsContents.AppendFormat("Size: {0}", PageSize); printerSettingsContents.AppendLine();
            printerSettingsContents.AppendFormat("Imageable Area: {0}", PageImageableArea); printerSettingsContents.AppendLine();
            printerSettingsContents.AppendFormat("Resolution: {0}", PageResolution);
            Contract.Ensures(Contract.Result<string>() != null);
            return printerSettingsContents.ToString();
        }

        /// <summary>
        /// Only the resolution is carried over; the imageable area is reset to fill the new page. A
        /// null info throws.
        /// </summary>
        public static PageSetupInfo ChangePageSize(PageSetupInfo info, Size newPageSize)
        {
            if (info == null) throw new ArgumentNullException(nameof(info));
            return new PageSetupInfo(newPageSize)
            {
                PageResolution = info.PageResolution
            };
            
        }

        /// <summary>
        /// Returns a copy of this PageSetupInfo object.  For optional parameters, a null
        /// value will just use the current value.
        /// </summary>
        /// <param name="pageSize">Optional page size, default null.</param>
        /// <param name="pageImageableArea">Optional imageable area, default null.</param>
        /// <param name="pageResolution">Optional resolution, default null.</param>
        /// <returns>Copy of PageSetupInfo with new values (if non-null).</returns>
        public PageSetupInfo With(
            Size? pageSize = null,
            Rect? pageImageableArea = null,
            int? pageResolution = null)
        {
            // Each null argument keeps the current value, so With(pageResolution: 600) copies size
            // and area and changes only the resolution.
            return new PageSetupInfo(
                pageSize ?? PageSize,
                pageImageableArea ?? PageImageableArea,
                pageResolution ?? PageResolution);
        }
    }
}
