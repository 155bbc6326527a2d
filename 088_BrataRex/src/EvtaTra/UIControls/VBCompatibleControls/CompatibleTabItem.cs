/*
 * A TabItem with a VB-style Visible flag; setting it to false collapses the tab so it takes no
 * space in the tab strip.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows;
    using System.Windows.Controls;

    public class CompatibleTabItem : TabItem
    {
        public CompatibleTabItem()
        {
        }

        public bool Visible
        {
            get { return this.Visibility == Visibility.Visible; }
            set { this.Visibility = value ? Visibility.Visible : Visibility.Collapsed; }
        }
    }
}
