/*
 * Wraps a data object so that callers see its X and Y dimensions as dimension proxies built by the
 * factory, along with its data source id.
 */
namespace BelreVo.Platform.Application.ICS.Model.Proxies
{
    using BelreVo.Platform.Application.ICS.Core;

    public class DataProxy : ModelProxy
    {
        public static readonly string XPropertyName = "X";
        public static readonly string YPropertyName = "Y";

        private readonly TransformedProperty<IcsDataDimension, DataDimensionProxy> _xDimension;
        private readonly TransformedProperty<IcsDataDimension, DataDimensionProxy> _yDimension;
        private readonly ICS_Data _data;

        public DataDimensionProxy X => _xDimension.Value;

        public DataDimensionProxy Y => _yDimension.Value;

        /// <summary>
        /// This is read straight from the data object on each access, on the caller's thread,
        /// rather than scheduled through the coordinator.
        /// </summary>
        public string DataItemId => _data.GetDataSourceId();

        public DataProxy(ICS_Data data, ICoordinator coordinator, IProxyFactory proxyFactory)
            : base(data, coordinator, proxyFactory)
        {
            _data = data;
            // Each dimension is read under the data object's own property-name constant and
            // converted with the factory.
            _xDimension = TransformProperty<IcsDataDimension, DataDimensionProxy>(XPropertyName, data, proxyFactory.GetDataDimensionProxy, ICS_Data.XPropertyName);
            _yDimension = TransformProperty<IcsDataDimension, DataDimensionProxy>(YPropertyName, data, proxyFactory.GetDataDimensionProxy, ICS_Data.YPropertyName);
        }
    }
}
