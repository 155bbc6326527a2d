using System.Linq;
using BelreVo.OiRemote.PrimitiveHandlers.Exceptions;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces;
using BelreVo.OiRemote.PrimitiveHandlers.Interfaces.Spreadsheet;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;

namespace BelreVo.OiRemote.PrimitiveHandlers.Handlers.Spreadsheet
{
    /// <summary>
    /// Main class for the Harmonized Refresh Primitive. This class has the handler that
    /// will receive the requests from the client side and will invoke the service to perform
    /// the refresh.
    /// </summary>
    /// <seealso cref="IPrimitiveHandler" />
    public class HarmonizedRefreshPrimitiveHandler : IPrimitiveHandler
    {
        /// <summary>
        /// This field is not null-checked, unlike the handlers in the other commands, so a null
        /// service only fails when Invoke is first called.
        /// </summary>
        private readonly IHarmonizedRefreshService _harmonizedRefreshService;

        /// <inheritdoc />
        public string Name { get; } = "spreadsheet.harmonizedRefresh";

        /// <summary>
        /// Initializes a new instance of the <see cref="HarmonizedRefreshPrimitiveHandler"/> class.
        /// </summary>
        /// <param name="harmonizedRefreshService">The harmonized refresh service.</param>
        public HarmonizedRefreshPrimitiveHandler(IHarmonizedRefreshService harmonizedRefreshService)
        {
            _harmonizedRefreshService = harmonizedRefreshService;
        }

        /// <summary>
        /// Performs a harmonized refresh based on the given options.
        /// </summary>
        /// <param name="scope">The scope to be refreshed.</param>
        /// <param name="options">The optional parameters for a refresh.</param>
        /// <returns>The result of the refresh.</returns>
        public HarmonizedRefreshResult Invoke(string scope, HarmonizedRefreshPrimitiveOptions options = null)
        {
            // A missing options object becomes an empty one. With that, SheetNames and Ranges are
            // null and DisableProgressIndicator is false, so the service never receives a null
            // options argument.
            options = options ?? new HarmonizedRefreshPrimitiveOptions();

            // The scope string is forwarded unchanged, and its meaning and validation belong to
            // the refresh service.
            return _harmonizedRefreshService.HarmonizedRefresh(scope, options);
        }
    }

    /// <summary>
    /// Possible options for a Harmonized Refresh.
    /// </summary>
    public class HarmonizedRefreshPrimitiveOptions
    {
        /// <summary>
        /// The sheet names to be refreshed.
        /// </summary>
        public System.Collections.Generic.IList<string> SheetNames { get; set; }

        /// <summary>
        /// The ranges to be refreshed.
        /// </summary>
        public System.Collections.Generic.IList<string> Ranges { get; set; }

        /// <summary>
        /// Whether or not to disable showing the progress indicator during the refresh.
        /// </summary>
        public bool DisableProgressIndicator { get; set; }
    }
}
