/*
 * Keeps a category's properties in one observable collection backed by a BindingList, so bound
 * views see additions and removals. It answers lookups and bulk operations by scanning that
 * collection. Derived classes decide how properties are added and removed, through the protected
 * Properties list.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public abstract class ChartFdsChartPropertyCategory : BaseFdsChartPropertyCategory
    {
        private readonly ObservableCollectionProperty<FdsChartProperty> _properties;

        // keep this around to allow addition and removing
        protected IList<FdsChartProperty> Properties
        {
            get { return _properties; }
        }
        public ChartFdsChartPropertyCategory(ICS_State state)
            : base(state)
        {
            // The collection is registered under the name "Properties" and must exist before any
            // accessor runs.
            this._properties = CreateCollection<FdsChartProperty>("Properties", new BindingList<FdsChartProperty>());
        }

        #region Adding / Removing
        public abstract void AddProperty(FdsChartPropertyDefinition def);
        public abstract void AddProperty(FdsChartProperty prop);
        public abstract void RemoveProperty(string name);
        public abstract List<ChartAttribute> RemoveProperty(FdsChartProperty prop);

        #endregion
        #region Accessors
        /// <summary>
        /// Checks reference membership, so a different instance with the same name returns false,
        /// unlike the overload that takes a name.
        /// </summary>
        public override bool PropertyExists(FdsChartProperty prop)
        {
            return this._properties.Contains(prop);
        }

        public override bool PropertyExists(string name)
        {
            return this._properties.Any(prop => prop.Name == name);
        }

        /// <summary>
        /// Returns null when no property has that exact, case-sensitive name, and the first match
        /// when names repeat.
        /// </summary>
        public override FdsChartProperty GetProperty(string name)
        {
            return this._properties.FirstOrDefault(prop => prop.Name == name);
        }
        #endregion

        #region UTILS
        /// <summary>
        /// Each child re-reads its own formula against the current library, so this should follow
        /// any rename or formula change.
        /// </summary>
        public override void ParseChildren()
        {
            foreach (FdsChartProperty p in this._properties)
            {
                p.ParseChildren();
            }
        }

        public override IEnumerable<FdsChartProperty> GetProperties()
        {
            return this._properties;
        }


        /// <summary>
        /// SelectMany is lazy: each property cancels its real-time feed and clears its value only
        /// when the result is enumerated, and again on every enumeration.
        /// </summary>
        public override IEnumerable<ChartAttribute> ClearAll()
        {
            return Properties.SelectMany(p => p.RemoveMyselfFromChart());
        }
        #endregion
    }
}
