namespace BelreVo.Platform.Application.ICS.Core {
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    internal class NumericResources {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal NumericResources() {
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("BelreVo.Platform.Application.ICS.Core.Numerics.NumericResources", typeof(NumericResources).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string CentimetersDescription {
            get {
                return ResourceManager.GetString("CentimetersDescription", resourceCulture);
            }
        }

        internal static string CentimetersLabel {
            get {
                return ResourceManager.GetString("CentimetersLabel", resourceCulture);
            }
        }

        internal static string InchesDescription {
            get {
                return ResourceManager.GetString("InchesDescription", resourceCulture);
            }
        }

        internal static string InchesLabel {
            get {
                return ResourceManager.GetString("InchesLabel", resourceCulture);
            }
        }

        internal static string PixelsDescription {
            get {
                return ResourceManager.GetString("PixelsDescription", resourceCulture);
            }
        }

        internal static string PixelsLabel {
            get {
                return ResourceManager.GetString("PixelsLabel", resourceCulture);
            }
        }
    }
}
