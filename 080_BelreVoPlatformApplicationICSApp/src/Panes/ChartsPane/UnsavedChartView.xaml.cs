/*
 * Code-behind for a WPF user control whose constructor does nothing beyond loading the layout
 * declared in its XAML markup through InitializeComponent.
 */
using BelreVo.Platform.Application.ICS.Application.Services;
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.ChartsPane
{
    /// <summary>
    /// Interaction logic for UnsavedChartView.xaml
    /// </summary>
    public partial class UnsavedChartView : UserControl
    {
        public UnsavedChartView()
        {
            InitializeComponent();
        }
    }
}
