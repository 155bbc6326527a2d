/*
 * Code-behind for the frequency selector panel; its constructor only loads the XAML-defined
 * content through InitializeComponent.
 */
using System.Diagnostics.CodeAnalysis;
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Frequency
{
    /// <summary>
    /// Interaction logic for FrequencySelector.xaml
    /// </summary>
    public partial class FrequencySelector : DockPanel
    {
        public FrequencySelector()
        {
            InitializeComponent();
        }
    }
}
