/*
 * Code-behind for a WPF user control; its constructor only loads the XAML-defined content through
 * InitializeComponent.
 */
using BelreVo.Platform.Application.ICS.Application;
using BelreVo.Platform.Application.ICS.Core;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.BatchJobApplication
{
    public partial class BatchJobMonitor : UserControl
    {
        public BatchJobMonitor()
        {
            InitializeComponent();
        }
    }
}
