/*
 * Code-behind that connects the control to a FormulaWorkspaceViewModel. When the DataContext
 * becomes such a model, the control gives it MultiFormulaRichTextBox as its formula editor and
 * subscribes to its DeleteFormulasClicked event. That event opens a DeleteFormulaDialog configured
 * with the current mode's IsScreening flag and owned by the Office application window. Errors are
 * logged through TPLogger.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using BelreVo.Utilities.Office;
using System.Windows.Interop;

namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    /// <summary>
    /// Interaction logic for FormulaWorkspaceControl.xaml
    /// </summary>
    public partial class FormulaWorkspaceControl : UserControl
    {
        public FormulaWorkspaceControl()
        {
            InitializeComponent();

            DataContextChanged += FormulaWorkspaceControl_DataContextChanged;
        }

        private void FormulaWorkspaceControl_DataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                // Any other DataContext, including null, is ignored.
                if (e.NewValue is FormulaWorkspaceViewModel workspace)
                {
                    workspace.FormulaTextEditor = MultiFormulaRichTextBox;
                    workspace.DeleteFormulasClicked += DeleteFormulasClicked;
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        private void DeleteFormulasClicked(object sender, EventArgs e)
        {
            try
            {
                // The DataContext is read again here because it may have changed since the
                // subscription was made.
                if (DataContext is FormulaWorkspaceViewModel)
                {
                    var mode = ((FormulaWorkspaceViewModel)DataContext).Mode;
                    var deleteFormulaDialog = new DeleteFormulaDialog(mode.IsScreening);
                    // The helper exists only to set a native owner. A WPF Window's Owner property
                    // accepts only another WPF Window, not a Win32 handle.
                    var helper = new WindowInteropHelper(deleteFormulaDialog)
                    {
                        Owner = Globals.OfficeApplication.Hwnd
                    };
                    deleteFormulaDialog.ShowModalDialog();
                }
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }
    }
}
