using System.Windows.Controls;

namespace BrataRex.DynamicControlBar
{
    /// <summary>
    /// One control of a DynamicControlBar: shows its ControlDataModel (the data context) as a
    /// button, an image button or a hyperlink, by the model's type.
    /// </summary>
    public partial class DynamicControl : ContentControl
    {
        public DynamicControl()
        {
            InitializeComponent();
        }
    }
}
