/*
 * Moves a hosted user control into one of this container's two header areas, a dock panel or an
 * expander, according to a host type, and makes that area and the control visible.
 * FormulaInformation.Show calls Host with its own HostType and inner element, so the hostable
 * control's XAML setting decides where the content ends up.
 */
using System.Windows.Controls;

namespace BelreVo.TaskPane.Widgets.Controls
{
    /// <summary>
    /// Interaction logic for ControlContainer.xaml
    /// </summary>
    public partial class ControlContainer : UserControl
    {
        public ControlContainer()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Reparenting only happens when the control currently sits in a Panel. If its parent is
        /// something else, or it has none, the control stays where it is, but the chosen header
        /// area and the control are still made visible. With None, only the control's visibility
        /// changes.
        /// </summary>
        public void Host(HostType hostType, UserControl control)
        {
            if (hostType == HostType.None)
            {
                control.Visibility = System.Windows.Visibility.Visible;
            }
            else if (hostType == HostType.Label)
            {
                // Remove control from current parent and move it to its new parent.
                var parent = control.Parent as Panel;
                if (parent != null)
                {
                    parent.Children.Remove(control);
                    // The control must be removed from its old panel first, because a WPF element
                    // can have only one logical parent and adding it while still attached throws.
                    HeaderLabelDockPanel.Children.Add(control);
                }

                HeaderLabelDockPanel.Visibility = System.Windows.Visibility.Visible;
                control.Visibility = System.Windows.Visibility.Visible;
            }
            else if (hostType == HostType.Expander)
            {
                // Remove control from current parent and move it to its new parent.
                var parent = control.Parent as Panel;
                if (parent != null)
                {
                    parent.Children.Remove(control);
                    // Setting Content replaces whatever the expander held before, so each
                    // container can host only one control this way.
                    HeaderExpander.Content = control;
                }

                HeaderExpander.Visibility = System.Windows.Visibility.Visible;
                control.Visibility = System.Windows.Visibility.Visible;
            }
        }



        public enum HostType
        {
            None,
            Label,
            Expander
        }
    }
}
