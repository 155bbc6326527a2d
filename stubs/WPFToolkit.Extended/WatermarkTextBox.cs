// Stand-in for the WPF toolkit's extended controls (WPFToolkit.Extended), which no registry serves:
// a text box that shows a watermark while empty (the chart label editor's name and formula boxes); the
// callers use only what TextBox gives.
namespace Microsoft.Windows.Controls
{
    using System.Windows.Controls;

    public class WatermarkTextBox : TextBox
    {
    }
}
