using System;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for Get Preslink File Paths functionality.
    /// </summary>
    public class GetPreslinkFilePathsHandler : IPrimitiveHandler
    {
        private readonly IGetPreslinkFilePathsService _service;

        /// <summary>
        /// Gets the name.
        /// </summary>
        public string Name => "presentation.experimental.getPreslinkFilePaths";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetPreslinkFilePathsHandler"/> class.
        /// </summary>
        public GetPreslinkFilePathsHandler(IGetPreslinkFilePathsService service)
        {
            _service = service ?? throw new ArgumentNullException(nameof(service));
        }

        /// <summary>
        /// Gets the Preslink file paths from shapes.
        /// </summary>
        /// <param name="shapeRefs">The shape references.</param>
        /// <param name="presentationRef">The presentation reference.</param>
        /// <returns>A primitive result containing the shape files with paths and any errors.</returns>
        public PrimitivesResult<GetPreslinkFilePathsData, GetPreslinkFilePathsErrorContext> Invoke(ShapeRef[] shapeRefs, PresentationRef presentationRef = null)
        {
            return _service.GetPreslinkFilePaths(shapeRefs, presentationRef);
        }
    }
}
