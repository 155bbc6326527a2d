/*
 * Wraps an IcsDataDimension for the proxy layer. The name is copied once at construction, while
 * the label is obtained through a property binding that the base class creates against the model
 * object.
 */
using Diag = System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;

namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    /// <summary>
    /// Proxy for data dimension objects.
    /// </summary>
    public sealed class DataDimensionProxy : ModelProxy
    {
        private readonly IcsDataDimension _dataDimension;
        public static readonly string NamePropertyName = "Name";
        public static readonly string LabelPropertyName = "Label";
        private readonly string _name;
        private readonly BoundProperty<string> _label;

        public DataDimensionProxy(IcsDataDimension dataDimension, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(dataDimension, coordinator, proxyFactory)
        {
            this._dataDimension = dataDimension;
            // Name is read only here and kept in a readonly field, so the Name getter always
            // returns the value the model had when the proxy was built.
            this._name = dataDimension.Name;
            this._label = this.BindProperty<string>(LabelPropertyName, dataDimension, IcsDataDimension.LabelPropertyName);
        }

        public string Name { get { return this._name; } }

        public string Label { get { return this._label.Value; } }
    }
}
