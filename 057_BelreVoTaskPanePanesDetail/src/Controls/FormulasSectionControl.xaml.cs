namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System.Diagnostics.CodeAnalysis;
  using System.Windows.Controls;
  using BelreVo.TaskPane.Lib.Controls;

  #endregion

  /// <summary>
  /// Interaction logic for FormulasSectionControl.xaml
  /// </summary>
  public partial class FormulasSectionControl : ResizableControlBase
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="FormulasSectionControl"/> class.
    /// </summary>
    public FormulasSectionControl()
    {
      this.InitializeComponent();
      // scvFormulas wraps trvRelated. It exists only after InitializeComponent, so this assignment
      // must stay after that call.
      this.MainScrollViewer = this.scvFormulas;
    }

    #endregion
  }
}
