using System;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Attribute
{
    /// <summary>
    /// The attribute name alone decides which object type receives the attribute.
    /// </summary>
    public interface IAttributeDispatcher
    {
        /// <summary>
        /// Submits an attribute for dispatch to the type of object determined by the name. An object of the
        /// correct type will be gotten or created based on the attribute name/namespace and the attribute will
        /// be dispatched to its SetFromAttribute method.
        /// </summary>
        /// <param name="attributeName">The name of the attribute being dispatched.</param>
        /// <param name="attributeValue">The value of the attribute.</param>
        void DispatchAttribute(string attributeName, string attributeValue);

        /// <summary>
        /// Lets a caller ask, by name, whether an attribute is kept out of the attributes manager.
        /// </summary>
        bool IsAttributeBannedFromAttributesManager(string attributeName);
    }
}
