namespace BelreVo.Platform.Application.ICS.Coi.Panes.References {
    using System;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class ReferencesPaneResources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal ReferencesPaneResources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Coi.Panes.References.ReferencesPaneResources", typeof(ReferencesPaneResources).Assembly);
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
        ///   Looks up a localized string similar to Chart.
        /// </summary>
        internal static string ChartParameterGroupLabel {
            get {
                return ResourceManager.GetString("ChartParameterGroupLabel", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to References.
        /// </summary>
        internal static string PaneTitle {
            get {
                return ResourceManager.GetString("PaneTitle", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0}:.
        /// </summary>
        internal static string ParameterLabelFormat {
            get {
                return ResourceManager.GetString("ParameterLabelFormat", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Plot {0}.
        /// </summary>
        internal static string PlotParameterGroupLabelFormat {
            get {
                return ResourceManager.GetString("PlotParameterGroupLabelFormat", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to {0} ({1}).
        /// </summary>
        internal static string ReferenceItemValueFormat {
            get {
                return ResourceManager.GetString("ReferenceItemValueFormat", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to (None).
        /// </summary>
        internal static string UnsetReferenceLabel {
            get {
                return ResourceManager.GetString("UnsetReferenceLabel", resourceCulture);
            }
        }
    }
}
