using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.Common.Services;
using BelreVo.OiRemote.Common.Constants;
using BelreVo.OiRemote.HostContext.Enums;
using BelreVo.OiRemote.HostContext.Interfaces;
using BelreVo.OiRemote.HostContext.Models;
using BelreVo.OiRemote.PrimitiveHandlers.Models;
using BelreVo.Utilities.Atlas;
using System;

namespace BelreVo.OiRemote.HostContext.Services
{
    /// <summary>
    /// Provides host context information for the office add-in.
    /// </summary>
    public class HostContextProvider : IHostContextProvider
    {
        private readonly IRegKeySettingsHelper _regKeySettingsHelper;

        /// <summary>
        /// Initializes a new instance of the <see cref="HostContextProvider"/> class.
        /// </summary>
        public HostContextProvider() : this(new RegKeySettingsHelper())
        {
        }

        /// <summary>
        /// For testing only — allows injection of the registry settings helper.
        /// </summary>
        internal HostContextProvider(IRegKeySettingsHelper regKeySettingsHelper)
        {
            // The public constructor supplies the real registry helper, so null is only possible
            // through this injection path.
            _regKeySettingsHelper = regKeySettingsHelper ?? throw new ArgumentNullException(nameof(regKeySettingsHelper));
        }

        /// <summary>
        /// Gets the host context for the specified UI type.
        /// </summary>
        /// <param name="hostContextUiType">The type of UI host (sidebar or dialog).</param>
        /// <returns>The host context containing application and environment information.</returns>
        public Models.HostContext GetHostContext(HostContextUiType hostContextUiType)
        {
            // Get Atlas version (FENDEMEX version)
            string atlasVersion = UserInformation.FendemexVersion;

            // Get Office host context globals
            var hostContextAppType = OfficeApplicationGlobals.Instance.HostContextAppType;
            var officeVersion = OfficeApplicationGlobals.Instance.OfficeVersion;
            var officeBuild = OfficeApplicationGlobals.Instance.OfficeBuild;
            // The debug flag defaults to false when the registry value is absent.
            bool isDebugMode = _regKeySettingsHelper.GetBoolRegKeySetting("OiRemote\\Settings", "EnableDebugMode", false);

            // Version and build values may be null; the model omits them from the JSON instead of
            // writing null.
            return new Models.HostContext
            {
                HostContextAppType = hostContextAppType,
                AtlasVersion = atlasVersion,
                OfficeVersion = officeVersion,
                OfficeBuild = officeBuild,
                HostContextUiType = hostContextUiType,
                IsDebugMode = isDebugMode
            };
        }
    }
}
