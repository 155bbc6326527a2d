using BelreVo.OfficeExtractor.PowerPoint.Core;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Charts;
using BelreVo.Utilities.Office.PowerPoint.Sections;
using BelreVo.Utilities.Office.PowerPoint.Shapes;
using BelreVo.Utilities.Office.PowerPoint.Slides;
using BelreVo.Utilities.Office.PowerPoint.TextBoxes;
using BelreVo.Utilities.Office.PowerPoint.Variables;
using MSO = Microsoft.Office.Core;
using PPT = Microsoft.Office.Interop.PowerPoint;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation {
    /// <summary>
    /// Optional placement for inserting a picture on a slide. A null position or size value means
    /// no value was supplied for it.
    /// </summary>
    public class AddImageOptions {
        public float? Left { get; set; }
        public float? Top { get; set; }
        public float? Width { get; set; }
        public float? Height { get; set; }
        /// <summary>
        /// Defaults to false, so the inserted picture is left unselected unless a caller asks for
        /// it.
        /// </summary>
        public bool ShouldSelectImage { get; set; }
    }
    /// <summary>
    /// Handler for extracting Office Interop content.
    /// </summary>
    public class RunOfficeExtractorHandler : IPrimitiveHandler {

        /// <summary>
        /// Constructs a new RunOfficeExtractorHandler.
        /// </summary>
        /// <param name="extractor">The extractor instance to use.</param>
        /// <exception cref="ArgumentNullException">Thrown if extractor is null.</exception>
        public RunOfficeExtractorHandler(IPresentationExtractor extractor) {
            // Rejects a null extractor here, so Invoke never needs its own null check.
            _extractor = extractor ?? throw new ArgumentNullException(nameof(extractor));
        }

        /// <summary>
        /// Name of the handler
        /// </summary>
        public string Name => "presentation.experimental.runOfficeExtractor";
        readonly IPresentationExtractor _extractor;

        /// <summary>
        /// Runs the presentation extractor.
        /// </summary>
        /// <returns>The extracted presentation content.</returns>
        public BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Presentation Invoke() {
            // Each call runs a new extraction of the open presentation; no result is cached
            // between calls.
            return _extractor.Extract();
        }
    }

}
