namespace BelreVo.TaskPane.Popout.Properties {
    /// <summary>
    ///   The popout's strings and images (Resources.resx), in the culture set.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal Resources() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("BelreVo.TaskPane.Popout.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        internal static string BelreVoWindow => ResourceManager.GetString("BelreVoWindow", Culture);

        internal static string popinTT => ResourceManager.GetString("popinTT", Culture);

        internal static System.Drawing.Bitmap pop_in => (System.Drawing.Bitmap)ResourceManager.GetObject("pop_in", Culture);

        internal static System.Drawing.Bitmap xclosebtnimage => (System.Drawing.Bitmap)ResourceManager.GetObject("xclosebtnimage", Culture);
    }
}
