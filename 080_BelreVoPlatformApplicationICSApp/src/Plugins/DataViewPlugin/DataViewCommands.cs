using System.Windows.Input;

using BelreVo.Platform.Application.ICS.General.DataViewPlugin;

namespace BelreVo.Platform.Application.ICS.Application.Plugins.DataViewPlugin
{
    /// <summary>
    /// define all the dataview commands.
    /// </summary>
    public static class DataViewCommands
    {
        /// <summary>
        /// defines the command for the export option.
        /// </summary>
        public static RoutedCommand Export = new RoutedCommand();

        /// <summary>
        /// defines the command for the delete series operation.
        /// </summary>
        public static RoutedCommand DeleteSeries = new RoutedCommand();

        /// <summary>
        /// defines the command for showing a specific series.
        /// </summary>
        public static RoutedCommand SetSeriesVisiblity = new RoutedCommand();

        /// <summary>
        /// defines the command for modifying the axis.
        /// </summary>
        public static RoutedCommand ModifyAxis = new RoutedCommand();

        /// <summary>
        /// Toggle optional report data column
        /// </summary>
        public static RoutedCommand ToggleReportViewOptionalData = new RoutedCommand();
    }
}
