namespace BelreVo.TaskPane.Panes.Troubleshooting.Controls
{
    /// <summary>
    /// This class represents an item in the listbox
    /// Which has a checkbox
    /// </summary>
    public class CheckableItem<T>
    {
        /// <summary>
        /// The element that will be returned when running selected action(s)
        /// </summary>
        public T Element { get; set; }

        /// <summary>
        /// The label of the element that will be displayed in the list
        /// </summary>
        public string Label { get; set; }

        /// <summary>
        /// Whether or not the checkbox is checked
        /// </summary>
        public bool IsChecked { get; set; }

        /// <summary>
        /// IsChecked starts false, so new items are unchecked.
        /// </summary>
        public CheckableItem(T element, string label)
        {
            Element = element;
            Label = label;
        }
    }
}
