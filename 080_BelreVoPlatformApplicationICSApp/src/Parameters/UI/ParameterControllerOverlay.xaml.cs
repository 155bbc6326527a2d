namespace BelreVo.Platform.Application.ICS.Application.Parameters.UI
{
    using System.Diagnostics.CodeAnalysis;

    /// <summary>
    /// Interaction logic for ParameterControllerOverlay.xaml
    /// </summary>
    public partial class ParameterControllerOverlay
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ParameterControllerOverlay"/> class.
        /// </summary>
        public ParameterControllerOverlay()
        {
            // Loads the XAML-defined visual tree; the overlay shown over a controlled parameter
            // comes entirely from that markup.
            InitializeComponent();
        }
    }
}
