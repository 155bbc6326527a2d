/*
 * Code-behind that only loads the XAML-defined layout for the print and export tab.
 */
using System.Windows.Controls;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    public partial class PrintExportTabView : UserControl
    {
        public PrintExportTabView()
        {
            InitializeComponent();
        }
    }
}
