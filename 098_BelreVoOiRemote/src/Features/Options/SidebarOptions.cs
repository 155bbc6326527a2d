using System.Diagnostics.CodeAnalysis;
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.Features.Options
{
    /// <summary>
    /// UI configuration options specific to sidebar components.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public class SidebarOptions : UIOptions
    {
        /// <summary>
        /// Gets the type identifier for sidebar UI options.
        /// </summary>
        public override string Type => "sidebar";

        /// <summary>
        /// Gets or sets the feature-to-APV key mapping.
        /// </summary>
        public string ApvKey { get; set; } 

        /// <summary>
        /// Gets/Sets the Supported Apps
        /// </summary>
        public SidebarSupportedApps SupportedApps = new SidebarSupportedApps();
    }

    /// <summary>
    /// Defines the mapping between applications and their supported Office app
    /// </summary>
    public class SidebarSupportedApps
    {
        /// <summary>
        /// Gets or sets the support excel app.
        /// </summary>
        public SidebarSupportedAppsOptions Spreadsheet { get; set; }

        /// <summary>
        /// Gets or sets the powerpoint app.
        /// </summary>
        public SidebarSupportedAppsOptions Presentation { get; set; }

        /// <summary>
        /// Gets or sets the word app.
        /// </summary>
        public SidebarSupportedAppsOptions Document { get; set; }

        /// <summary>
        /// Determines whether the given application type is supported.
        /// </summary>
        /// <param name="appType">The application type.</param>
        /// <returns>true if options are configured for the given application type; otherwise, false.</returns>
        public bool IsSupportedBy(HostContextAppType appType)
        {
            // An app counts as supported exactly when its options object is present; its ApvKey
            // may still be null.
            switch (appType)
            {
                case HostContextAppType.Spreadsheet:
                    return Spreadsheet != null;
                case HostContextAppType.Presentation:
                    return Presentation != null;
                case HostContextAppType.Document:
                    return Document != null;
                // App types not listed here are never supported.
                default:
                    return false;
            }
        }
        /// <summary>
        /// Get sidebar options by app type
        /// </summary>
        /// <param name="appType">the app type</param>
        /// <returns>Sidebar options</returns>
        public SidebarSupportedAppsOptions GetByAppType(HostContextAppType appType)
        {
            switch (appType)
            {
                case HostContextAppType.Spreadsheet:
                    return Spreadsheet;
                case HostContextAppType.Presentation:
                    return Presentation;
                case HostContextAppType.Document:
                    return Document;
                default:
                    // This returns null both for unlisted app types and for listed apps with no
                    // options set, so callers should check IsSupportedBy or handle null.
                    return null;
            }
        }
    }

    /// <summary>
    /// Defines the  sidebar options that can be enabled at the application level.
    /// </summary>
    public class SidebarSupportedAppsOptions
    {
        /// <summary>
        /// Gets or sets the feature-to-APV key mapping.
        /// </summary>
        public string ApvKey { get; set; }
    }
}
