// Stand-in for the WPF toolkit (WPFToolkit), which no registry serves: its date picker is the one
// WPF took over from it, under the toolkit's names.
using System.Windows.Markup;

[assembly: XmlnsDefinition("http://schemas.microsoft.com/wpf/2008/toolkit", "Microsoft.Windows.Controls")]

namespace Microsoft.Windows.Controls
{
    public class DatePicker : System.Windows.Controls.DatePicker
    {
    }
}
