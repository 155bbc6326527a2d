namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System.Windows;
  using System.Windows.Controls;
  using BelreVo.TaskPane.Lib;
  using BelreVo.Utilities.Atlas;

  #endregion

  /// <summary>
  /// Interaction logic for ChartTooLargeControl.xaml
  /// </summary>
  public partial class ChartTooLargeControl : UserControl
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="ChartTooLargeControl"/> class.
    /// </summary>
    public ChartTooLargeControl()
    {
      // Only builds the four chart action buttons declared in the XAML; the class adds no
      // behaviour of its own.
      InitializeComponent();
    }

    #endregion
  }
}
