/*
 * Constructing the dialog loads its XAML-declared content through InitializeComponent.
 */
namespace BelreVo.Platform.Application.ICS.Application.DebugViews.Parameters
{
    internal partial class DebugParameterControllerDialog
    {
        public DebugParameterControllerDialog()
        {
            InitializeComponent();
        }
    }
}
