using BelreVo.TaskPane.FuelService.Models;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Panes.Detail.ViewModels
{
    /// <summary> View Model (VM) for creating binding between chart property collection to its corresponding view (UI).</summary>
    public class ChartPropertyViewModel : ViewModelBase
    {
        /// <summary>ChartProperty for which we are creating a view model.</summary>
        private ChartProperty _chartProperty;

        /// <summary> Creates view for a ChartProperty object</summary>
        /// <param name="chartProperty">ChartProperty for which VM needs to be created.</param>
        public ChartPropertyViewModel(ChartProperty chartProperty)
        {
            // The wrapped object is never checked for null, so every getter below throws if the
            // constructor was given null.
            _chartProperty = chartProperty;
        }

        /// <summary> Gets Label </summary>
        public string Label
        {
            // Read through on each access, so the view only sees later changes to the model if
            // something raises PropertyChanged.
            get { return _chartProperty.Label; }
        }

        /// <summary> Gets value </summary>
        public string Value
        {
            get { return _chartProperty.Value; }
        }

        /// <summary> Gets Tooltip </summary>
        public string Tooltip
        {
            get { return _chartProperty.ToolTip; }
        }

        /// <summary> Gets reference </summary>
        public string Reference
        {
            get { return _chartProperty.Reference; }
        }
    }
}
