namespace BelreVo.Platform.Application.ICS.Application.ChartLabels.AdvancedLabelsDialog
{
    using System.Windows;
    using System.Windows.Input;

    /// <summary>
    /// Commands for chart labels interaction with the property library
    /// </summary>
    public static class ChartLabelsCommands
    {
        /// <summary>
        /// Command to edit a user chart property
        /// </summary>
        public static RoutedCommand EditProperty = new RoutedCommand();

        /// <summary>
        /// Command to edit a property (in the chart)
        /// </summary>
        public static RoutedCommand EditPropertyInChart = new RoutedCommand();

        /// <summary>
        /// Command to delete a property (from the library)
        /// </summary>
        public static RoutedCommand DeleteProperty = new RoutedCommand();
    }
}
