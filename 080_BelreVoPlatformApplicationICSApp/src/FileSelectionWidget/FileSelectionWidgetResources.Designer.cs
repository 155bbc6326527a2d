namespace BelreVo.Platform.Application.ICS.Application.FileSelectionWidget {
    using System;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class FileSelectionWidgetResources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal FileSelectionWidgetResources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Application.FileSelectionWidget.FileSelectionWidgetResources", typeof(FileSelectionWidgetResources).Assembly);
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
        ///   Looks up a localized string similar to The name of the exported file; each chart of a batch adds its own name to it..
        /// </summary>
        internal static string ExportFileNameInfoToolTip {
            get {
                return ResourceManager.GetString("ExportFileNameInfoToolTip", resourceCulture);
            }
        }
    }
}
