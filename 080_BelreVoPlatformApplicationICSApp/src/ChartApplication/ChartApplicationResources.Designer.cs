namespace BelreVo.Platform.Application.ICS.Application.ChartApplication {
    using System;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class ChartApplicationResources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal ChartApplicationResources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Application.ChartApplication.ChartApplicationResources", typeof(ChartApplicationResources).Assembly);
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
        ///   Looks up a localized string similar to Lock the tab before you rename it..
        /// </summary>
        internal static string MustLockToRenameMessage {
            get {
                return ResourceManager.GetString("MustLockToRenameMessage", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Save the chart before you lock its tab..
        /// </summary>
        internal static string MustSaveToLockMessage {
            get {
                return ResourceManager.GetString("MustSaveToLockMessage", resourceCulture);
            }
        }
    }
}
