/*
 * Base for controls that can be placed inside a ControlContainer. It carries a HostType dependency
 * property, settable from XAML, that defaults to None, meaning the control is only made visible
 * where it already is.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Utilities.Atlas;

namespace BelreVo.TaskPane.Widgets.Controls
{
    public class ControlContainerHostableControl : UserControl
    {
        public ControlContainerHostableControl()
        {
            // The base constructor runs before any derived constructor, so this call happens
            // before a derived control's InitializeComponent.
            MainThread.Init();
        }

        public static readonly DependencyProperty HostTypeProperty =
            DependencyProperty.Register("HostType", typeof(ControlContainer.HostType), typeof(ControlContainerHostableControl), new PropertyMetadata(ControlContainer.HostType.None));

        public ControlContainer.HostType HostType
        {
            get { return (ControlContainer.HostType)GetValue(HostTypeProperty); }
            set { SetValue(HostTypeProperty, value); }
        }
    }
}
