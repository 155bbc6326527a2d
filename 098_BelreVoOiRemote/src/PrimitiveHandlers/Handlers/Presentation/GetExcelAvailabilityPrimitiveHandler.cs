using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.Shims.Interfaces;
using System;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Presentation
{
    /// <summary>
    /// Primitive handler to get Excel availability.
    /// </summary>
    public class GetExcelAvailabilityPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// The slide insertion shim also reports Excel availability, so it is reused here.
        /// </summary>
        private readonly IDMInsertPowerPointSlidesShim _dmShim;

        /// <summary>
        /// Gets the name of the primitive.
        /// </summary>
        public string Name => "presentation.getExcelAvailability";

        /// <summary>
        /// Initializes a new instance of the <see cref="GetExcelAvailabilityPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="dmCoiCom">The DM shim for Excel availability.</param>
        public GetExcelAvailabilityPrimitiveHandler(IDMInsertPowerPointSlidesShim dmCoiCom)
        {
            _dmShim = dmCoiCom ?? throw new ArgumentNullException(nameof(dmCoiCom));
        }

        /// <summary>
        /// Invokes the primitive to get Excel availability.
        /// </summary>
        /// <returns>The Excel availability state.</returns>
        public ExcelProcessState Invoke()
        {
            // The state comes straight from the shim with no mapping or caching.
            return _dmShim.GetExcelAvailability();
        }
    }
}
