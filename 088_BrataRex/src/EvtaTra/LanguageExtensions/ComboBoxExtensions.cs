using System.Windows.Controls;

namespace EvtaTra.LanguageExtensions
{
    /// <summary>
    /// VB6-style list calls on a WPF combo box: an item added gets the item data of its place in
    /// the list, counted from 1.
    /// </summary>
    public static class ComboBoxExtensions
    {
        public static void Add(this ComboBox comboBox, object item)
        {
            comboBox.Items.Add(item);
        }

        /// <summary>
        /// The item data of the first item whose text is the one given; 0 when none has it.
        /// </summary>
        public static int NGetItemData(this ComboBox comboBox, string text)
        {
            for (int i = 0; i < comboBox.Items.Count; i++)
            {
                if (comboBox.Items[i]?.ToString() == text) return i + 1;
            }
            return 0;
        }
    }
}
