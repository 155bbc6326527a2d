// Stands in for Office (PowerPoint): a presentation's slide size and orientation (a 16:9 slide of 960 by 540 points by
// default), and the class behind it.
using System.Runtime.InteropServices;
using Microsoft.Office.Core;

namespace Microsoft.Office.Interop.PowerPoint
{
    [ComImport, Guid("3F8B1E27-94C6-4A0D-B5E2-8C7A1D03F694")]
    public interface PageSetup
    {
        float SlideWidth { get; set; }
        float SlideHeight { get; set; }
        int FirstSlideNumber { get; set; }
        PpSlideSizeType SlideSize { get; set; }
        MsoOrientation SlideOrientation { get; set; }
        MsoOrientation NotesOrientation { get; set; }
    }

    public class PageSetupClass : PageSetup
    {
        private float _width = 960, _height = 540;

        /// <summary>A size set by hand makes the slide size custom.</summary>
        public float SlideWidth
        {
            get => _width;
            set
            {
                _width = value;
                SlideSize = PpSlideSizeType.ppSlideSizeCustom;
            }
        }

        public float SlideHeight
        {
            get => _height;
            set
            {
                _height = value;
                SlideSize = PpSlideSizeType.ppSlideSizeCustom;
            }
        }

        public int FirstSlideNumber { get; set; } = 1;
        /// <summary>
        /// Setting SlideSize in this stub leaves the width and height as they are; in PowerPoint,
        /// choosing a preset size also resizes the slides.
        /// </summary>
        public PpSlideSizeType SlideSize { get; set; } = PpSlideSizeType.ppSlideSizeOnScreen16x9;

        /// <summary>Slides wider than high are landscape; turning them swaps width and height.</summary>
        public MsoOrientation SlideOrientation
        {
            get => _width >= _height ? MsoOrientation.msoOrientationHorizontal : MsoOrientation.msoOrientationVertical;
            set
            {
                if (value != SlideOrientation && value != MsoOrientation.msoOrientationMixed)
                {
                    float width = _width;
                    _width = _height;
                    _height = width;
                }
            }
        }

        public MsoOrientation NotesOrientation { get; set; } = MsoOrientation.msoOrientationVertical;
    }

    [ComImport, Guid("C4D7A2E9-06B3-4F18-9E5C-7A2B1D8F0E36")]
    public interface DefaultWebOptions
    {
        Microsoft.Office.Core.MsoTriState UpdateLinksOnSave { get; set; }
    }

    public class DefaultWebOptionsClass : DefaultWebOptions
    {
        public Microsoft.Office.Core.MsoTriState UpdateLinksOnSave { get; set; } = Microsoft.Office.Core.MsoTriState.msoTrue;
    }
}
