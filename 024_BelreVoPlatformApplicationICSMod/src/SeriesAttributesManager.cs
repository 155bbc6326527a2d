/*
 * An attributes manager for a series that refuses explicitly modeled attributes and passes each
 * accepted change on to the comp series through CompSeriesManager.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model {
    public class SeriesAttributesManager : AttributesManager {
        private readonly CompSeriesManager _compsManager;

        public SeriesAttributesManager(ICS_State state, ICS_Object obj, CompSeriesManager compsManager)
            : base(state, obj, new AttributeDispatcher<ICS_Series>(obj as ICS_Series, new Dictionary<string, AttributeDispatchInfo<ICS_Series>>())) {
            if (null == compsManager) {
                throw new ArgumentNullException(nameof(compsManager));
            }
            _compsManager = compsManager;
        }

        public override void ChangeUserAttribute(string attrName, string attrValue) {
            // Throws before anything changes, so a refused attribute reaches neither this series
            // nor its comps.
            if (((ICS_Series)ParentObject).IsAttributeBannedFromAttributesManager(attrName)) {
                throw new Exception(string.Format("{0} is an explicitly modeled attribute.  Use the appropriate API call on ICS_Series.", attrName));
            }
            base.ChangeUserAttribute(attrName, attrValue);
            _compsManager.ChangeUserAttributeFromParent(attrName, attrValue);
        }

        /// <summary>
        /// Applies the change, which already forwards it to the comps, then returns the series
        /// reported by a further ChangeUserAttributeFromParent call.
        /// </summary>
        public IEnumerable<ICS_Series> ChangeUserAttributeGetAffected(string attrName, string attrValue) {
            ChangeUserAttribute(attrName, attrValue);
            var children = _compsManager.ChangeUserAttributeFromParent(attrName, attrValue);
            return children;
        }
    }
}
