/*
 * A ToggleButton that exposes Background as a VB-style BackColor; reading it gives null when the
 * background isn't a SolidColorBrush.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows.Controls.Primitives;
    using System.Windows.Media;

    public class CompatibleToggleButton : ToggleButton
    {
        public CompatibleToggleButton()
        {
        }

        public SolidColorBrush BackColor
        {
            get { return this.Background as SolidColorBrush; }
            set { this.Background = value; }
        }
    }
}
