/*
 * Code-behind for the ArgumentControl user control; its constructor only loads the XAML-defined
 * layout.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.TaskPane.Panes.Insert.Controls {
    /// <summary>
    ///   Interaction logic for ArgumentControl.xaml
    /// </summary>
    public partial class ArgumentControl : UserControl {
        public ArgumentControl() {
            this.InitializeComponent();
        }

    }
}
