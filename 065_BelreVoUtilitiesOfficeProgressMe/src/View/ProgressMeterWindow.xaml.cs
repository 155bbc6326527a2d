/*
 * Code-behind for the meter window: it loads the XAML content and lets the user drag the window,
 * and only the left button starts DragMove, which needs that button held down.
 */
using System.Windows;
using System.Windows.Input;

namespace BelreVo.Utilities.OfficeProgressMeter.View
{
    public partial class ProgressMeterWindow : Window
    {
        public ProgressMeterWindow()
        {
            InitializeComponent();
        }

        protected void DragOnMouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
                DragMove();
        }
    }
}
