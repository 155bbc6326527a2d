namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  using System.Windows.Controls;

  public partial class CopyExpandCollapseAllControl : UserControl
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="CopyExpandCollapseAllControl"/> class.
    /// </summary>
    public CopyExpandCollapseAllControl()
    {
      // The XAML declares no children, so the control shows nothing by itself.
      this.InitializeComponent();
    }

    #endregion
  }
}
