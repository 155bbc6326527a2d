namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System.Diagnostics.CodeAnalysis;
  using System.Windows.Controls;
  using BelreVo.TaskPane.Lib.Controls;

  #endregion

  /// <summary>
  /// Interaction logic for FormulaDefinitionControl.xaml
  /// </summary>
  public partial class FormulaDefinitionControl : ResizableControlBase
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="FormulaDefinitionControl"/> class.
    /// </summary>
    public FormulaDefinitionControl()
    {
      // No MainScrollViewer is assigned, because the XAML declares no ScrollViewer for the base
      // class to use.
      this.InitializeComponent();
    }

    #endregion
  }
}
