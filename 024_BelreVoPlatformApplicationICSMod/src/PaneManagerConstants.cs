/*
 * Holds the string ids of four panes: charts, plot options, drawing and chart labels.
 */
namespace BelreVo.Platform.Application.ICS.Model
{
   public class PaneManagerConstants
   {
      public const string ChartsPaneId = "Pane.Charts";
      public const string PlotOptionsPaneId = "Pane.PlotOptions";
      public const string DrawingPaneId = "Pane.Drawing";
      public const string ChartLabelsPaneId = "Pane.ChartLabels";
   }
}
