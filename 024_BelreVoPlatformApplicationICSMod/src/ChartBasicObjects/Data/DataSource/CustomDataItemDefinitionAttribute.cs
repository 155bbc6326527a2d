using System;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource
{
    // Used to mark a DataItemDefinition to be a Custom Type and sets the name
    // ICS will refer when registering or resuming a custom type.
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = true)]
    internal class CustomDataItemDefinitionAttribute : System.Attribute
    {
        #region Constructors

        /// <summary>
        /// The name is the lookup key in CustomDataSourceStore, so it must be unique across the
        /// assembly.
        /// </summary>
        public CustomDataItemDefinitionAttribute(string definitionName)
        {
            _definitionName = definitionName;
        }

        #endregion

        #region interface

        public override string ToString()
        {
            // The postcondition holds only if a non-null name was passed to the constructor.
            Contract.Ensures(Contract.Result<string>() != null);
            return _definitionName;
        }

        #endregion

        #region private

        private readonly string _definitionName;

        #endregion
    }
}
