using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    /// <summary>
    /// Describes an enable and disable value for an attribute name in fds chart
    /// </summary>
    public class EnableDisableAttributeNameValue
    {
        /// <summary>
        /// The name of the fds chart attribute
        /// </summary>
        public string AttributeName
        {
            get { return _attributeName; }
        }

        /// <summary>
        /// The enabled attribute value for the given <see cref="AttributeName"/>
        /// </summary>
        public string AttributeEnableValue
        {
            get { return _attributeEnableValue; }
        }

        /// <summary>
        /// The disabled attribute value for the given <see cref="AttributeName"/>
        /// </summary>
        public string AttributeDisableValue
        {
            get { return _attributeDisableValue; }
        }

        private readonly string _attributeName;
        private readonly string _attributeEnableValue;
        private readonly string _attributeDisableValue;

        /// <summary>
        /// Ctor
        /// </summary>
        public EnableDisableAttributeNameValue(string attributeName, string attributeEnableValue, string attributeDisableValue)
        {
            // All three strings are required non-null so callers can write either value to the
            // chart without a null check; empty strings are still accepted.
            if (attributeName == null) throw new System.ArgumentNullException();
            if (attributeEnableValue == null) throw new System.ArgumentNullException();
            if (attributeDisableValue == null) throw new System.ArgumentNullException();
            // Fields are readonly and set only here, so an instance never changes after
            // construction.
            _attributeName = attributeName;
            _attributeEnableValue = attributeEnableValue;
            _attributeDisableValue = attributeDisableValue;
        }
    }
}
