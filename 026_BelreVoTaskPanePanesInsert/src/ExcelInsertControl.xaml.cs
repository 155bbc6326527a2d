using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// The insert pane in Excel: identifiers, the formula list, the selected formula's arguments
    /// and definition, and the formula workspace, output into the workbook
    /// (ExcelInsertControlViewModel), as PowerPointInsertControl and WordInsertControl are in their
    /// applications.
    /// </summary>
    public partial class ExcelInsertControl : InsertControlBase
    {
        public ExcelInsertControl()
        {
            try
            {
                InitializeComponent();
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
            }
        }

        protected override InsertControlViewModelBase CreateInsertControlViewModel() => ExcelInsertControlViewModel.Create();
    }
}
