/*
 * Carries the previous and new active typeahead items for a routed event, plus its handler
 * delegate.
 */
using System;

namespace BelreVo.Platform.Presentation.Typeahead
{
    public class ActiveItemChangedEventArgs : System.Windows.RoutedEventArgs
    {
        public ActiveItemChangedEventArgs(object oldItem, object newItem)
        {
            // The as cast turns null or a non-TypeaheadDataSetItem into null instead of throwing.
            OldItem = oldItem as TypeaheadDataSetItem;
            NewItem = newItem as TypeaheadDataSetItem;
        }

        public TypeaheadDataSetItem OldItem { get; internal set; }
        public TypeaheadDataSetItem NewItem { get; internal set; }
    }


    public delegate void ActiveItemChangedEventHandler(object sender, ActiveItemChangedEventArgs e);
}
