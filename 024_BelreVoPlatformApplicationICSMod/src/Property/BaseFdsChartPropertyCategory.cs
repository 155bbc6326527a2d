/*
 * Defines the shared base for chart property categories: each category keeps a reference to the
 * shared ICS_State and an observable category type. Derived classes supply property lookup,
 * clearing, real-time cancellation and child parsing. The type is turned into a display name
 * through a fixed mapping.
 */
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model.Property
{
    public abstract class BaseFdsChartPropertyCategory : ModelObject
    {
        /// <summary>
        /// Type and Name dereference this field, but this class never assigns it, so a derived
        /// class must set it before either is read.
        /// </summary>
        protected ObservableProperty<FdsChartPropertyCategoryType> _categoryType;
        protected ICS_State _state;

        public abstract bool PropertyExists(FdsChartProperty prop);
        public abstract bool PropertyExists(string name);
        public abstract FdsChartProperty GetProperty(string name);
        public abstract IEnumerable<ChartAttribute> ClearAll();
        public abstract void CancelRTRequests();
        public abstract void ParseChildren();
        public abstract IEnumerable<FdsChartProperty> GetProperties();

        public FdsChartPropertyCategoryType Type
        {
            get { return this._categoryType.Value; }
        }

        public string Name
        {
            get
            {
                return BaseFdsChartPropertyCategory.GetName(this.Type);
            }
        }
        /// <summary>
        /// Maps a category type to its display name, for example Series gives "Series".
        /// </summary>
        public static string GetName(FdsChartPropertyCategoryType type)
        {
            switch (type)
            {
                case FdsChartPropertyCategoryType.BelreVo:
                    return "BelreVo";
                case FdsChartPropertyCategoryType.User:
                    return "User";
                case FdsChartPropertyCategoryType.Series:
                    return "Series";
                case FdsChartPropertyCategoryType.Template:
                    return "Template";
                // Any value not listed, such as a cast integer, falls back to "User", so two types
                // can share a name.
                default:
                    return "User";
            }
        }
        public BaseFdsChartPropertyCategory(ICS_State state)
        {
            this._state = state;
        }

        protected enum AddRemove
        {
            ADD, REMOVE
        }
    }
}
