/*
 * Insert panel for PowerPoint that supplies a PowerPointInsertControlViewModel to
 * InsertControlBase. An exception from InitializeComponent is logged and swallowed, so
 * construction still completes.
 */
using BelreVo.TaskPane.Lib;
using BelreVo.TaskPane.Panes.Insert.ViewModels;
using System;
using System.Windows;

namespace BelreVo.TaskPane.Panes.Insert
{
    public partial class PowerPointInsertControl : InsertControlBase
    {
        public PowerPointInsertControl()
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

        protected override InsertControlViewModelBase CreateInsertControlViewModel() => PowerPointInsertControlViewModel.Create();
    }
}
