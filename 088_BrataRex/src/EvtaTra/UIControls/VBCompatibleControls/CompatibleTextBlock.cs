/*
 * A TextBlock that exposes its Text as a VB-style Caption and its IsEnabled as Enabled.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows.Controls;

    public class CompatibleTextBlock : TextBlock
    {
        public CompatibleTextBlock()
        {
        }

        public string Caption
        {
            get { return Text; }
            set { Text = value; }
        }

        public bool Enabled
        {
            get { return this.IsEnabled; }
            set { this.IsEnabled = value; }
        }
    }
}
