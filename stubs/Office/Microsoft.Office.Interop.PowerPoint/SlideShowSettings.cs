// Stands in for Office (PowerPoint): how a presentation's slide show runs, and the class behind it.
using System;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3C8A6E1F-7B25-4D93-9E04-B2F6D1A8C573")]
    public interface SlideShowSettings
    {
        PpSlideShowAdvanceMode AdvanceMode { get; set; }
        PpSlideShowRangeType RangeType { get; set; }
        PpSlideShowType ShowType { get; set; }
        MsoTriState LoopUntilStopped { get; set; }
        MsoTriState ShowWithAnimation { get; set; }
        MsoTriState ShowWithNarration { get; set; }
        int StartingSlide { get; set; }
        int EndingSlide { get; set; }
    }

    public class SlideShowSettingsClass : SlideShowSettings
    {
        private readonly Func<int> _slideCount;
        private int? _endingSlide;

        internal SlideShowSettingsClass(Func<int> slideCount)
        {
            _slideCount = slideCount;
        }

        public PpSlideShowAdvanceMode AdvanceMode { get; set; } = PpSlideShowAdvanceMode.ppSlideShowUseSlideTimings;
        public PpSlideShowRangeType RangeType { get; set; } = PpSlideShowRangeType.ppShowAll;
        public PpSlideShowType ShowType { get; set; } = PpSlideShowType.ppShowTypeSpeaker;
        public MsoTriState LoopUntilStopped { get; set; } = MsoTriState.msoFalse;
        public MsoTriState ShowWithAnimation { get; set; } = MsoTriState.msoTrue;
        public MsoTriState ShowWithNarration { get; set; } = MsoTriState.msoTrue;
        /// <summary>
        /// This stub takes any value for StartingSlide and EndingSlide, unlike PowerPoint, which
        /// raises an error for a slide number outside 1 to the slide count.
        /// </summary>
        public int StartingSlide { get; set; } = 1;

        /// <summary>The last slide of the presentation, unless set.</summary>
        public int EndingSlide
        {
            get => _endingSlide ?? _slideCount();
            set => _endingSlide = value;
        }
    }
}
