namespace BelreVo.TaskPane.Lib.Properties {
    /// <summary>
    ///   The sidebar's strings (Resources.resx), in the culture set.
    /// </summary>
    public class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal Resources() {
        }

        public static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("BelreVo.TaskPane.Lib.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        public static global::System.Globalization.CultureInfo Culture { get; set; }

        public static string Detail => ResourceManager.GetString("Detail", Culture);

        public static string Edit => ResourceManager.GetString("Edit", Culture);

        public static string Help => ResourceManager.GetString("Help", Culture);

        public static string Insert => ResourceManager.GetString("Insert", Culture);
    }
}
