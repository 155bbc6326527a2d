/*
 * Code-behind for a user control that only loads its XAML-defined layout.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
  public partial class ReferenceWidgetSelectorControl : UserControl
  {
    public ReferenceWidgetSelectorControl()
    {
      InitializeComponent();
    }
  }
}
