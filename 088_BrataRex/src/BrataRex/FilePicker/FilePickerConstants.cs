/*
 * Fixed values for the file picker: comma-separated extension filters per file family, the service
 * name and relative path used to build the picker URL, and a set of browser state settings.
 */
using System.Collections.Generic;

namespace BrataRex.FilePicker
{
    public static class FilePickerConstants
    {
        public const string ExcelFileExtensions = ".xls,.xlt,.xlsm,.xlsb,.xlsx,.xlst";
        public const string PowerPointFileExtensions = ".ppt,.pot,.pptx,.pptm,.potx,.potm";
        public const string WordFileExtensions = ".docx,.doc,.docm";
        public const string ImagesFileExtensions = ".jpeg,.jpg,.wmf,.emf,.tiff,.tif,.bmp,.png,.gif";
        /// <summary>
        /// Appended to the service base URL by WebAppLoader.GetAppUrl after trimming a leading '/'.
        /// </summary>
        public const string LimaPath = "services/productivity-suite-public/html/filepicker/v3/";
        /// <summary>
        /// The name looked up in the service broker; it also appears in the load-error log.
        /// </summary>
        public const string LimaWebAppServiceName = "my";

        /// <summary>
        /// Exposed as read-only, but the dictionary behind it is a plain Dictionary.
        /// </summary>
        public static readonly IReadOnlyDictionary<string, object> BrowserState =
            new Dictionary<string, object>()
            {
                { "TOOLBAR", string.Empty },
                { "HIDE_STATUS_BAR", true },
                { "APP_LOG_STAMP", "BrowserComponent" },
                { "SIZE_TO_CONTENT", true },
                { "AUTHENTICATION_METHOD", "none" },
                { "SHARE_COMPONENT_ARGS_WITH_POPUPS", true },
                { "MULTI_PROCESS_MODE", true }
            };
    }
}
