/*
 * Code-behind for a control whose content comes entirely from its XAML.
 */
namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  using System.Windows;
  using System.Windows.Controls;

  public partial class DetailHtmlReportControl : UserControl
  {
    public DetailHtmlReportControl()
    {
      this.InitializeComponent();
    }
  }
}
