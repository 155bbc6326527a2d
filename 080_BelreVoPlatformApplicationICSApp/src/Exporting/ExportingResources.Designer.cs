namespace BelreVo.Platform.Application.ICS.Application.Exporting {
    using System;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class ExportingResources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal ExportingResources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Application.Exporting.ExportingResources", typeof(ExportingResources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Choose the size of the exported chart:.
        /// </summary>
        internal static string PromptForSizeDialogMessage {
            get {
                return ResourceManager.GetString("PromptForSizeDialogMessage", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Export Size.
        /// </summary>
        internal static string PromptForSizeDialogTitle {
            get {
                return ResourceManager.GetString("PromptForSizeDialogTitle", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to The chart has too many identifiers to open: shorten the list by {0} characters..
        /// </summary>
        internal static string TooManyTickersErrorMessage {
            get {
                return ResourceManager.GetString("TooManyTickersErrorMessage", resourceCulture);
            }
        }
    }
}
