namespace BelreVo.TaskPane.Panes.Pitchly.Properties {
    /// <summary>
    ///   The Pitchly pane's strings (Resources.resx), in the culture set.
    /// </summary>
    internal class Resources {
        private static global::System.Resources.ResourceManager resourceMan;

        internal Resources() {
        }

        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (resourceMan == null) {
                    resourceMan = new global::System.Resources.ResourceManager("BelreVo.TaskPane.Panes.Pitchly.Properties.Resources", typeof(Resources).Assembly);
                }
                return resourceMan;
            }
        }

        internal static global::System.Globalization.CultureInfo Culture { get; set; }

        internal static string ChangePlaceholderCaption => ResourceManager.GetString("ChangePlaceholderCaption", Culture);

        internal static string SelectPlaceholderCaption => ResourceManager.GetString("SelectPlaceholderCaption", Culture);

        internal static string SelectPlaceholderTooltip => ResourceManager.GetString("SelectPlaceholderTooltip", Culture);
    }
}
