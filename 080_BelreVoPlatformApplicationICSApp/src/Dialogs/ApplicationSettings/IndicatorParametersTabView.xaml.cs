/*
 * Code-behind for the indicator parameters settings tab; it only loads the XAML-defined layout
 * through InitializeComponent.
 */
using System.Windows.Controls;
using BelreVo.Platform.Application.ICS.Application.Controls;
using BelreVo.Platform.Application.ICS.Core;


namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    /// <summary>
    /// Interaction logic for IndicatorParametersTabView.xaml
    /// </summary>
    public partial class IndicatorParametersTabView : UserControl
    {
        public IndicatorParametersTabView()
        {
            this.InitializeComponent();
        }
    }
}
