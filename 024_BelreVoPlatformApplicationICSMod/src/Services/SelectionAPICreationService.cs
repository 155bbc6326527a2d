/*
 * Creates selection API and widget resolution objects for the host's home exchange. A flag fixed
 * at construction chooses between the unit-test factories and the normal ones. Each call reads
 * HomeExchange again, so every new object gets the exchange current at that moment.
 */
using System;
using BelreVo.Interop.MidaTia;
using BelreVo.Platform.Application.ICS.Core.Threading;
using BelreVo.Platform.Application.ICS.General;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    public class SelectionAPICreationService
    {
        #region Fields

        /// <summary>
        ///     The run in unit test mode.
        /// </summary>
        private readonly bool _unitTest;

        /// <summary>
        ///     The host settings service.
        /// </summary>
        private readonly IHostSettingsService _hostSettingsService;

        #endregion

        #region Constructors

        public SelectionAPICreationService(bool forUnitTests, IHostSettingsService hostSettingsService)
        {
            _unitTest = forUnitTests;
            // A missing settings service is rejected up front, so the create methods can read
            // HomeExchange without a null check.
            if (hostSettingsService == null)
            {
                throw new ArgumentNullException("hostSettingsService");
            }

            _hostSettingsService = hostSettingsService;
        }

        #endregion

        #region Public Methods

        /// <summary>
        ///     Creates the selection API.
        /// </summary>
        /// <returns>The new selection API.</returns>
        public IMidaTia CreateSelectionAPI()
        {
            var localExchange = _hostSettingsService.HomeExchange;
            var selectionApi = _unitTest ? SelectionAPIWrapper.CreateDefaultSelectionInterfaceForUnitTest() : SelectionAPIWrapper.CreateDefaultSelectionInterface();
            // The wrapper keeps the exchange and later sends it as a LOCAL_EXCHANGE=value
            // argument. An empty exchange sends no such argument, and a null one makes the
            // argument generation throw ArgumentNullException.
            selectionApi.UpdateLocalExchange(localExchange);
            return selectionApi;
        }

        /// <summary>
        ///     Creates the widget resolution.
        /// </summary>
        /// <returns>The new widget resolution.</returns>
        public IWidgetResolution CreateWidgetResolution()
        {
            var localExchange = _hostSettingsService.HomeExchange;
            // This uses the same flag with the condition negated: true selects the unit-test
            // factory.
            return !_unitTest ? IDResolutionWrapper.CreateWidgetResolution(localExchange) : IDResolutionWrapper.CreateWidgetResolutionForUnitTest(localExchange);
        }

        #endregion
    }
}
