using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model;

namespace BelreVo.Platform.Application.ICS.Application.Dialogs.ApplicationSettings
{
    /// <summary>
    /// Interaction logic for DisplayAndSystemTabView.xaml
    /// </summary>
    public partial class DisplayAndSystemTabView
    {
        /// <summary>
        /// Initializes a new instance of the DisplayAndSystemTabView class.
        /// </summary>
        public DisplayAndSystemTabView()
        {
            // Loads the XAML-defined content; the bindings and named elements it declares do not
            // exist before this call.
            InitializeComponent();
        }
    }
}
