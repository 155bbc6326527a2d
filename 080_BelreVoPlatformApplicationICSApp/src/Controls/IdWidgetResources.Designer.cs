namespace BelreVo.Platform.Application.ICS.Application.Controls {
    using System;

    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    internal class IdWidgetResources {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        internal IdWidgetResources() {
        }

        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Application.Controls.IdWidgetResources", typeof(IdWidgetResources).Assembly);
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
        ///   Looks up a localized string similar to Debt Composite Builder.
        /// </summary>
        internal static string DebtCB {
            get {
                return ResourceManager.GetString("DebtCB", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Debt Universe Builder.
        /// </summary>
        internal static string DebtUB {
            get {
                return ResourceManager.GetString("DebtUB", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Equity Composite Builder.
        /// </summary>
        internal static string EquityCB {
            get {
                return ResourceManager.GetString("EquityCB", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Equity Universe Builder.
        /// </summary>
        internal static string EquityUB {
            get {
                return ResourceManager.GetString("EquityUB", resourceCulture);
            }
        }

        /// <summary>
        ///   Looks up a localized string similar to Identifier Lookup.
        /// </summary>
        internal static string IL {
            get {
                return ResourceManager.GetString("IL", resourceCulture);
            }
        }
    }
}
