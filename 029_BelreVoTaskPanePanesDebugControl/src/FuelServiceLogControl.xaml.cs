#region Using Directives

using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

using BelreVo.TaskPane.FuelService;
using BelreVo.TaskPane.Lib;

#endregion

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// Interaction logic for FuelServiceLogControl.xaml
    /// </summary>
    public partial class FuelServiceLogControl : UserControl
    {
        #region Construction
        
        /// <summary>
        /// Initializes a new instance of the <see cref="FuelServiceLogControl"/> class.
        /// </summary>
        public FuelServiceLogControl()
        {
            InitializeComponent();

            // Requests are reported on the thread that made them; the list is read again on the
            // control's own.
            ServiceHistoryLogger.ServiceRequestReported += (sender, e) => Dispatcher.BeginInvoke(new Action(HistoryList.Items.Refresh));
        }
        #endregion

        /// <summary>
        /// Shows the request that was double clicked and the service's answer in a log viewer.
        /// </summary>
        private void HistoryList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            if (HistoryList.SelectedItem is ServiceHistoryRecord record)
            {
                new FuelServiceLogViewer(record.Request + Environment.NewLine + Environment.NewLine + record.Result.Result).Show();
            }
        }
    }
}
