using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute
{
    /// <summary>
    /// Attribute dispatcher that dispatches attributes in <see cref="string"/> form to
    /// the target <typeparamref name="T"/>.
    /// </summary>
    public class AttributeDispatcher<T> : IAttributeDispatcher
    {
        /// <summary>
        /// The object that every dispatch action and ban check is applied to.
        /// </summary>
        private readonly T _target;
        private readonly Dictionary<string, AttributeDispatchInfo<T>> _attributeDispatchLookup;

        /// <summary>
        /// The dispatch table is copied, so later changes to dispatchCollection do not affect this
        /// dispatcher.
        /// </summary>
        public AttributeDispatcher(T target, IDictionary<string, AttributeDispatchInfo<T>> dispatchCollection)
        {
            Contract.Requires(!ReferenceEquals(target, null));
            Contract.Requires(null != dispatchCollection);

            _target = target;

            // Lookups ignore case, so "Color" and "color" resolve to the same entry. The copy
            // throws ArgumentException if two keys differ only by case.
            _attributeDispatchLookup = new Dictionary<string, AttributeDispatchInfo<T>>(dispatchCollection,
                                                                                        StringComparer.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Unknown names and entries without an action are ignored without error. The
        /// DispatchFuncArgs constructor requires attributeName and attributeValue to be non-null.
        /// </summary>
        public void DispatchAttribute(string attributeName, string attributeValue)
        {
            AttributeDispatchInfo<T> attributeDispatchInfo;
            bool found = _attributeDispatchLookup.TryGetValue(attributeName, out attributeDispatchInfo);

            // If the attribute does not exist in our dictionary just return
            if (!found)
                return;

            //If the attribute dispatch Action is null ignore this attribute.
            if(null != attributeDispatchInfo.AttributeDispatchAction)
                attributeDispatchInfo.AttributeDispatchAction(new AttributeDispatchInfo<T>.DispatchFuncArgs(_target, attributeName, attributeValue));
        }

        /// <summary>
        /// Checks if the <paramref name="attributeName"/> is banned from the
        /// <see cref="IAttributesManager.ModifyAttributes"/> method
        /// (and by extension, the Attributes template tool)
        /// </summary>
        /// <returns><c>true</c> if the parameterless method should not set this attribute; otherwise, <c>false</c>.</returns>
        public bool IsAttributeBannedFromAttributesManager(string attributeName)
        {
            // Unknown attribute names are never banned.
            Contract.Requires(attributeName != null);

            AttributeDispatchInfo<T> attributeDispatchInfo;
            return _attributeDispatchLookup.TryGetValue(attributeName, out attributeDispatchInfo)
                       ? attributeDispatchInfo.IsBannedFromAttributesManager(new AttributeDispatchInfo<T>.BanFromAttrManagerFuncArgs(_target))
                       : false;
        }
    }
}
