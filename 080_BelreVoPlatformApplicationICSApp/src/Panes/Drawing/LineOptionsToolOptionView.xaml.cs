/*
 * Code-behind for the line options view; its constructor only loads the XAML-defined layout
 * through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Panes.Drawing {
    /// <summary>
    /// Interaction logic for LineOptionsToolOptionView.xaml
    /// </summary>
    public partial class LineOptionsToolOptionView : UserControl {
        public LineOptionsToolOptionView() {
            InitializeComponent();
        }
    }
}
