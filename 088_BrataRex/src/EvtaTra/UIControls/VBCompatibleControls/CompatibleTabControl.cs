/*
 * A WPF TabControl whose VB-style Value maps to SelectedIndex. Its Pages lookups return tabs as
 * CompatibleTabItem, found by name or by index.
 */
namespace EvtaTra.UIControls.VBCompatibleControls
{
    using System.Windows.Controls;

    public class CompatibleTabControl : TabControl
    {
        public CompatibleTabControl()
        {
        }

        public int Value
        {
            get { return this.SelectedIndex; }
            set { this.SelectedIndex = value; }
        }

        public CompatibleTabItem Pages(string key)
        {
            foreach (object item in this.Items)
            {
                CompatibleTabItem tabItem = item as CompatibleTabItem;
                if (tabItem == null)
                {
                    return null;
                }

                // string.Equals makes this an exact, case-sensitive comparison.
                if (tabItem.Name.Equals(key))
                {
                    return tabItem;
                }
            }

            return null;
        }

        public CompatibleTabItem Pages(int index)
        {
            // Returns null when the item at that index isn't a CompatibleTabItem; an index out of
            // range throws.
            return this.Items[index] as CompatibleTabItem;
        }
    }
}
