using System;
using System.ComponentModel.Composition;
using NotNullAttribute = JetBrains.Annotations.NotNullAttribute;
using CanBeNullAttribute = JetBrains.Annotations.CanBeNullAttribute;

namespace BelreVo.Platform.Application.ICS.Coi.Referencing
{
    /// <summary>
    /// Attribute identifying a method that can resolve document
    /// references for a specific parameter type.
    /// </summary>
    [MetadataAttribute]
    [AttributeUsage(validOn: AttributeTargets.Method,
                    AllowMultiple = false,
                    Inherited = true)]
    public class ParameterBinderAttribute : ExportAttribute, IParameterBinderMetadata
    {
        /// <summary>
        /// Backing store for the <see cref="ParameterType" /> property.
        /// </summary>
        private readonly Type _paramType;

        /// <summary>
        /// Gets the type of the parameter the method is responsible for binding.
        /// </summary>
        /// <value>The type of the parameter the method is responsible for binding.</value>
        public Type ParameterType
        {
            get { return _paramType; }
        }

        /// <summary>
        /// Initializes an instance of the
        /// <see cref="ParameterBinderAttribute">ParameterBinderAttribute</see>
        /// class.
        /// </summary>
        /// <param name="paramType">
        /// The type of the parameter this method binds.
        /// </param>
        public ParameterBinderAttribute([NotNull] Type paramType)
            : base(contractName: AttributedModelServices.GetContractName(type: typeof(ParameterBinder)),
                   contractType: typeof(ParameterBinder))
        {
            // The type is not checked for null here, so a null would only surface later, when
            // GetParameterDescriptor uses it.
            _paramType = paramType;
        }
    }
}
