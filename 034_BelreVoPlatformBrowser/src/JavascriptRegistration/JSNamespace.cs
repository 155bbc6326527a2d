namespace BelreVo.Platform.Browser.JavascriptRegistration
{
    /// <summary>
    /// Namespaces are dotted paths, each built from its parent, so renaming a parent renames every
    /// child. For example, PromisesContextMenuEvents is
    /// "ALVATEC.promise.controller.contextMenu.events".
    /// </summary>
    public static class JSNamespace
    {
        /// <summary>
        /// Namespace for Workstation "data" object, and widget callbacks.
        /// </summary>
        public static readonly string ALVATEC = "ALVATEC";

        /// <summary>
        /// Namespace for public API methods which are accessible from within BelreVo.
        /// </summary>
        public static readonly string ALVATECPublic = "ALVATECPublic";

        /// <summary>
        /// The data object's older namespace, under which the deprecated functions still answer.
        /// </summary>
        public static readonly string FDS = "FDS";

        /// <summary>
        /// Namespace for Workstation "promise" object.
        /// </summary>
        public static readonly string Promises = $"{ALVATEC}.promise";

        /// <summary>
        /// Namespace for Workstation browser debug functions
        /// </summary>
        public static readonly string PromisesBrowserDebug = $"{Promises}.browser.debug";

        /// <summary>
        /// Namespace for Workstation "promise.workstation" object.
        /// </summary>
        public static readonly string PromisesWorkstation = $"{Promises}.workstation";

        /// <summary>
        /// Namespace for Workstation "promise.controller" object.
        /// </summary>
        public static readonly string PromisesController = $"{Promises}.controller";

        public static readonly string PromisesBrowser = $"{Promises}.browser";
        public static readonly string PromisesControllerEvents = $"{PromisesController}.events";
        public static readonly string PromisesToolbar = $"{PromisesController}.toolbar";
        public static readonly string PromisesContextMenu = $"{PromisesController}.contextMenu";
        public static readonly string PromisesContextMenuEvents = $"{PromisesContextMenu}.events";
        public static readonly string PromisesPortfolio = $"{PromisesController}.portfolio";
        public static readonly string PromisesPortfolioEvents = $"{PromisesPortfolio}.events";
        public static readonly string PromisesPrintSettings = $"{PromisesController}.printSettings";
        public static readonly string PromisesHostSettings = $"{PromisesController}.hostSettings";
        public static readonly string PromisesHostSettingsEvents = $"{PromisesHostSettings}.events";
        public static readonly string PromiseShortcuts = $"{PromisesController}.shortcuts";
        public static readonly string PromiseBroadcast = $"{PromisesController}.broadcast";
        public static readonly string PromiseBroadcastChannels = $"{PromiseBroadcast}.channels";

        /// <summary>
        /// Namespace for Workstation "promise.clipboard" object.
        /// </summary>
        public static readonly string PromiseClipboard = $"{Promises}.clipboard";

        /// <summary>
        /// Namespace for Workstation "promise.runApp" object.
        /// </summary>
        public static readonly string PromiseRunApp = $"{Promises}.runApp";

        public static readonly string PromiseDownload = $"{Promises}.download";
        public static readonly string PromiseDownloadEvents = $"{PromiseDownload}.events";
        public static readonly string PromisesControllerScriptBuilder = $"{PromisesController}.scriptBuilder";
        public static readonly string PromisesControllerScriptBuilderEvents = $"{PromisesControllerScriptBuilder}.events";

        /// <summary>
        /// Namespace for Workstation "async" object.
        /// </summary>
        public static readonly string AsyncControllerEvents = $"{ALVATEC}.async.controller.events";

        /// <summary>
        /// The public tree mirrors part of the ALVATEC.promise tree under the separate root
        /// "ALVATECPublic".
        /// </summary>
        public static readonly string PublicPromises = $"{ALVATECPublic}.promise";
        public static readonly string PublicPromisesWorkstation = $"{PublicPromises}.workstation";
        public static readonly string PublicPromisesController = $"{PublicPromises}.controller";
        public static readonly string PublicPromisesBrowser = $"{PublicPromises}.browser";
        public static readonly string PublicPromisesToolbar = $"{PublicPromisesController}.toolbar";
        public static readonly string PublicPromisesPrintSettings = $"{PublicPromisesController}.printSettings";
        public static readonly string PublicPromisesControllerEvents = $"{PublicPromisesController}.events";
    }
}
