namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System.Diagnostics.CodeAnalysis;
  using System.Windows.Controls;
  using BelreVo.TaskPane.Lib.Controls;

  #endregion

  /// <summary>
  /// Interaction logic for FormulaDefinitionTextControl.xaml
  /// </summary>
  public partial class FormulaDefinitionTextControl : ResizableControlBase
  {
    #region construction

    /// <summary>
    /// Initializes a new instance of the <see cref="FormulaDefinitionTextControl"/> class.
    /// </summary>
    public FormulaDefinitionTextControl()
    {
      this.InitializeComponent();
      // The base class gets scvDefinition, the viewer around trvDefinitions. Assign it only after
      // InitializeComponent has created that named element.
      this.MainScrollViewer = this.scvDefinition;
    }

    #endregion
  }
}
