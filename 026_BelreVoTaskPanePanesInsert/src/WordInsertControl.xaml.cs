/*
 * Word insert-tab control that loads its XAML, logs any load failure and supplies a
 * WordInsertControlViewModel.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Lib.Controls;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// Interaction logic for WordInsertControl.xaml
    /// </summary>
    public partial class WordInsertControl : InsertControlBase
    {
        public WordInsertControl()
        {
            // If InitializeComponent throws, the error is logged and construction still completes.
            try
            {
                InitializeComponent();
            }
            catch (Exception ex)
            {
                TPLogger.Error(ex);
            }
        }

        protected override InsertControlViewModelBase CreateInsertControlViewModel()
        {
            return WordInsertControlViewModel.Create();
        }

    }
}
