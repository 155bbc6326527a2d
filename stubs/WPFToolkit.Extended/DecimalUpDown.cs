// Stand-in for the WPF toolkit's extended controls (WPFToolkit.Extended), which no registry serves:
// a decimal spinner (the size selector's width and height); the callers hold it and call none of its
// own members.
namespace Microsoft.Windows.Controls
{
    public class DecimalUpDown : Spinner
    {
    }
}
