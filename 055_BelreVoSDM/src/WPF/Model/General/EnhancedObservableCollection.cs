/*
 * Adds an in-place Replace to an observable collection. The first match of the old item is swapped
 * through SetItem, which raises a replace notification. If the old item is missing, a warning is
 * logged and the method returns false.
 */
using System.Collections.ObjectModel;
using EvtaTra.Utilities;

namespace BelreVo.SDM.WPF.Model.General
{
    public class EnhancedObservableCollection<T> : ObservableCollection<T>
    {
        public bool Replace(T oldItem, T newItem)
        {
            if (!Contains(oldItem))
            {
                Logger.LogWarning("Old item doesn't exist when trying to replace.");
                return false;
            }

            SetItem(IndexOf(oldItem), newItem);
            return true;
        }
    }
}
