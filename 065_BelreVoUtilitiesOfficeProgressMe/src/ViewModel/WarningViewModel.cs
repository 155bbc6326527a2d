/*
 * Holds warnings newest first, because a stack enumerates in reverse push order, and after each
 * add it tells bound lists to reload with a Reset notification. Example: pushing A and then B
 * enumerates B, A.
 */
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;

namespace BelreVo.Utilities.OfficeProgressMeter.ViewModel
{
    internal class WarningViewModel : INotifyCollectionChanged, IEnumerable
    {
        private readonly Stack<string> _warnings = new Stack<string>();

        public int WarningsCount => _warnings.Count;

        public void AddWarning(string warning)
        {
            _warnings.Push(warning);
            OnNotifyCollectionChanged();
        }

        public event NotifyCollectionChangedEventHandler CollectionChanged;

        public void OnNotifyCollectionChanged()
        {
            CollectionChanged?.Invoke(this, new NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset));
        }

        public IEnumerator GetEnumerator()
        {
            return _warnings.GetEnumerator();
        }
    }
}
