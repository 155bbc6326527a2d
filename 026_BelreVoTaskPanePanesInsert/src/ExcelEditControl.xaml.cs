/*
 * Code-behind for an edit control that logs XAML loading failures instead of rethrowing them,
 * hands its base class an Excel-specific view model through a factory override, and builds its
 * status control lazily.
 */
using System;
using System.Windows;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System.Windows.Controls;
using BelreVo.TaskPane.Panes.Insert.Controls;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Interaction logic for ExcelEditControl.xaml
    /// </summary>
    public partial class ExcelEditControl
    {
        private Control _statusControl;

        public ExcelEditControl()
        {
            try
            {
                this.InitializeComponent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override EditControlViewModelBase CreateEditControlViewModel()
        {
            return ExcelEditControlViewModel.Create();
        }
        
        public override System.Windows.Controls.Control StatusControl
        {
            get
            {
                // The status control is created on first read and then reused, and its DataContext
                // is copied only at that moment.
                return _statusControl ?? (_statusControl = new ModeStatusControl {DataContext = this.DataContext});
            }
        }
    }
}
