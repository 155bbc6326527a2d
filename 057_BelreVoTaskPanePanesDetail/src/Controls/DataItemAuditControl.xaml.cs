namespace BelreVo.TaskPane.Panes.Detail.Controls
{
  #region namespaces

  using System.Diagnostics.CodeAnalysis;
  using System.Windows.Controls;
  using BelreVo.TaskPane.Lib.Controls;

  #endregion

  /// <summary>
  /// Interaction logic for DataItemAuditControl.xaml
  /// </summary>
  public partial class DataItemAuditControl : ResizableControlBase
  {
    /// <summary>
    /// Initializes a new instance of the <see cref="DataItemAuditControl"/> class.
    /// </summary>
    public DataItemAuditControl()
    {
      this.InitializeComponent();
      // Hands the outer scroll viewer to the base class. This must follow InitializeComponent,
      // which creates scvDataItem.
      this.MainScrollViewer = this.scvDataItem;
    }
  }
}
