/*
 * Looks attribute names up in AttributeDispatchInfoRegistry.SeriesRegistry, then either runs the
 * registered dispatch action on the series or reports whether the attributes manager must refuse
 * that attribute. An unregistered name makes all three methods return false without doing
 * anything.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model {
    public static class SeriesAttributeHelper {
        /// <summary>
        /// Returns true whenever the name is registered, even if its dispatch action is null and
        /// nothing runs.
        /// </summary>
        public static bool TryDispatchExplicitlyModeledAttribute(this ICS_Series icsSeries, string attributeName, string attributeValue) {
            AttributeDispatchInfo<ICS_Series> dispatchInfo;
            if (!AttributeDispatchInfoRegistry.SeriesRegistry.TryGetValue(attributeName, out dispatchInfo)) {
                return false;
            }

            dispatchInfo.AttributeDispatchAction?.Invoke(new AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs(icsSeries, attributeName, attributeValue));
            return true;
        }

        public static bool TryDispatchExplicitlyModeledUnmanagedAttribute(this ICS_Series icsSeries, string attributeName, string attributeValue) {
            AttributeDispatchInfo<ICS_Series> dispatchInfo;
            if (!AttributeDispatchInfoRegistry.SeriesRegistry.TryGetValue(attributeName, out dispatchInfo)) {
                return false;
            }

            // We only perform dispatch on attributes that belong outside of the attributes manager
            if (!(dispatchInfo.IsBannedFromAttributesManager(new AttributeDispatchInfo<ICS_Series>.BanFromAttrManagerFuncArgs(icsSeries)))) {
                return false;
            }

            dispatchInfo.AttributeDispatchAction?.Invoke(new AttributeDispatchInfo<ICS_Series>.DispatchFuncArgs(icsSeries, attributeName, attributeValue));
            return true;
        }

        /// <summary>
        /// SeriesAttributesManager calls this to reject changes to attributes that have their own
        /// API on ICS_Series.
        /// </summary>
        public static bool IsAttributeBannedFromAttributesManager(this ICS_Series icsSeries, string attributeName) {
            Contract.Requires(attributeName != null);
            AttributeDispatchInfo<ICS_Series> dispatchInfo;
            if (!AttributeDispatchInfoRegistry.SeriesRegistry.TryGetValue(attributeName, out dispatchInfo)) {
                return false;
            }

            return dispatchInfo.IsBannedFromAttributesManager(new AttributeDispatchInfo<ICS_Series>.BanFromAttrManagerFuncArgs(icsSeries));
        }
    }
}
