/*
 * Holds widget controller preferences, defaulting to FQL mode, merged dates, recommended on, no
 * favorites and list display. Only Recommended, Favorites and DisplayMode are serialized; Set
 * copies just those three from a controller, leaving Mode and IsMergeDatesEnabled as they were.
 */
using BelreVo.QRLib;
using BelreVo.QRLib.Data;
using BelreVo.QRLib.Service;
using BelreVo.TaskPane.Widgets;
using Newtonsoft.Json;
using static BelreVo.TaskPane.Widgets.WidgetController;

namespace BelreVo.QRLib.UI {
    class WidgetControllerSettings
    {
        [JsonIgnore]
        public Mode Mode { get; set; }
        [JsonIgnore]
        public bool IsMergeDatesEnabled { get; set; }
        public bool Recommended { get; set; }
        public Favorites Favorites { get; set; }

        public FormulaListDisplayMode DisplayMode { get; set; }

        public WidgetControllerSettings()
        {
            Mode = Mode.Fql;
            IsMergeDatesEnabled = true;
            Recommended = true;
            Favorites = Favorites.None;
            DisplayMode = FormulaListDisplayMode.List;
        }

        public void Set(WidgetController controller)
        {
            Recommended = controller.GetBelreVoRecommended();
            Favorites = controller.GetFavorites();
            DisplayMode = controller.GetFormulaListDisplayMode();
        }
    }
}
