using System;
using System.Collections.Generic;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Helpers;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Presentation;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation.Experimental
{
    /// <summary>
    /// A handler for Fetch Preslink Files functionality.
    /// </summary>
    public class FetchPreslinkFilesHandler : IPrimitiveHandler
    {
        private readonly IFetchPreslinkFilesService _fetchPreslinkFilesService;

        /// <summary>
        /// Gets the name.
        /// </summary>
        public string Name => "presentation.experimental.fetchPreslinkFiles";

        /// <summary>
        /// Initializes a new instance of the <see cref="FetchPreslinkFilesHandler"/> class.
        /// </summary>
        public FetchPreslinkFilesHandler(
            IFetchPreslinkFilesService fetchPreslinkFilesService)
        {
            _fetchPreslinkFilesService = fetchPreslinkFilesService ?? throw new ArgumentNullException(nameof(fetchPreslinkFilesService));
        }

        /// <summary>
        /// Gets the PreSlink files from shapes with the specified function app.
        /// </summary>
        /// <param name="shapeRefs">The shape references.</param>
        /// <param name="presentationRef">The presentation reference.</param>
        /// <param name="options">The options for functionApp.</param>
        /// <returns>A primitive result containing the shape files with preslink tags paths and any errors.</returns>
        public PrimitivesResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext> Invoke(IList<ShapeRef> shapeRefs, PresentationRef presentationRef = null, FetchPreslinkFilesOptions options = null)
        {
            // A null list becomes an InvalidArgument result instead of an exception, matching the
            // result-based error style of this operation.
            if (shapeRefs == null)
            {
                return PrimitivesResultHelper.CreateSingleErrorResult<FetchPreslinkFilesData, FetchPreslinkFilesErrorContext>("InvalidArgument", "shapeRefs cannot be null");
            }

            return _fetchPreslinkFilesService.FetchPreslinkFiles(shapeRefs, presentationRef, options);
        }
    }
}
