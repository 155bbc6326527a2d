using System.Windows.Controls.Primitives;

namespace BelreVo.Utilities.Atlas.Themes.Fusion.Components
{
    /// <summary>
    ///     Interaction logic for ToggleSwitch.xaml
    /// </summary>
    public partial class ToggleSwitch : ToggleButton
    {
        /// <summary>
        ///     Initializes a new instance of the <see cref="ToggleSwitch" /> class.
        /// </summary>
        public ToggleSwitch()
        {
            // Has no logic of its own and behaves as a plain ToggleButton. Its look comes from the
            // XAML and any theme styles.
            InitializeComponent();
        }
    }
}
