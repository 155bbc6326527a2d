/*
 * Keeps one series' properties twice: in a bindable observable collection, and in a ternary search
 * tree keyed by each property's undecorated name reversed. A decorated Name is the series base
 * name followed by the undecorated name, so reversing the text puts the shared part first. This
 * lets a decorated name be looked up through the tree's best match and then confirmed by an exact
 * comparison of the full Name. DoAdd and RemoveByUndecoratedName update both structures together.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    //This class is used to support property syntax like this:
    /*
     * <C+8F>+^ENTVAL
     * In the cases where a series is referenced along with one of its properties.
     */
    public class SeriesFdsChartPropertyList : ModelObject
    {
        private readonly ICS_Series _series;
        private readonly ObservableCollectionProperty<SeriesFdsChartProperty> _properties;

        private readonly TernarySearchTree<SeriesFdsChartProperty> _propsByReversedUndecoratedName = new TernarySearchTree<SeriesFdsChartProperty>(true);
       
        public ICS_Series Series
        {
            get { return _series; }
        }
        public IEnumerable<SeriesFdsChartProperty> SeriesProperties
        {
            get { return _properties.Value; }
        }
        public int Count
        {
            get { return _properties.Count; }
        }
        public bool IsReadOnly
        {
            get { return false; }
        }

        public SeriesFdsChartPropertyList(ICS_Series series)
        {
            if (series == null) throw new ArgumentNullException("series");
            _series = series;
            _properties = CreateCollection<SeriesFdsChartProperty>("Properties", new BindingList<SeriesFdsChartProperty>());
        }

        private void DoAdd(SeriesFdsChartProperty item)
        {
            _properties.Add(item);
            // The key is the reversed undecorated name, so "CLOSE" is stored under "ESOLC".
            _propsByReversedUndecoratedName.Insert(item.UndecoratedName.StrReverse(), item);
        }

        public void Add(SeriesFdsChartProperty item)
        {
            DoAdd(item);
        }

        public bool Contains(SeriesFdsChartProperty item)
        {
            // Matching is by undecorated name, not by reference, so a different property with the
            // same undecorated name counts as contained.
            return _propsByReversedUndecoratedName.ContainsKey(item.UndecoratedName.StrReverse());
        }

        public bool ContainsDecoratedName(string decoratedName)
        {
            SeriesFdsChartProperty foundProperty = null;

            // A best match is accepted only when its full decorated Name equals the input, so a
            // match on the shared end alone returns false.
            if (!_propsByReversedUndecoratedName.TryGetBestMatchingValue(decoratedName.StrReverse(), ref foundProperty))
            {
                return false;
            }

            // The match should be exact for this to have succeeded.
            return foundProperty.Name == decoratedName;
        }

        public SeriesFdsChartProperty GetByDecoratedName(string decoratedName)
        {
            SeriesFdsChartProperty foundProperty = null;

            if (_propsByReversedUndecoratedName.TryGetBestMatchingValue(decoratedName.StrReverse(), ref foundProperty) && foundProperty.Name == decoratedName)
            {
                return foundProperty;
            }
            
            // Unlike ContainsDecoratedName, a miss here throws instead of returning a value.
            throw new KeyNotFoundException("No SeriesProperty with that name was found.");
        }

        public bool ContainsUndecoratedName(string undecoratedName)
        {
            return _propsByReversedUndecoratedName.ContainsKey(undecoratedName.StrReverse());
        }

        public SeriesFdsChartProperty GetByUndecoratedName(string undecoratedName)
        {
            return _propsByReversedUndecoratedName[undecoratedName.StrReverse()];
        }

        public void RemoveByUndecoratedName(string undecoratedName)
        {
            // The item is fetched before the tree entry is removed so that the same object can
            // then be removed from the observable collection, which keeps both structures in step.
            var item = _propsByReversedUndecoratedName[undecoratedName.StrReverse()];
            _propsByReversedUndecoratedName.Remove(undecoratedName.StrReverse());
            _properties.Remove(item);
        }
    }

}
