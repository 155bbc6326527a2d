/*
 * Builds the data source manager that fits the runtime type of an item definition, passing each
 * kind the state, the parent data or the flags it needs.
 */
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	public class DataSourceManagerFactory : IDataSourceManagerFactory
	{
		private readonly ICS_State _state;

		public DataSourceManagerFactory(ICS_State state)
		{
			_state = state;
		}
		public IDataSourceManager CreateDataSourceManager(ICS_Data parentData, IDataItemDefinition absoluteDefinition)
		{
			// Casting to dynamic moves overload resolution to run time on the definition's actual
			// type. A CalculationDataItemDefinition gets the calculation manager, and a type that
			// matches no overload makes the runtime binder throw.
			return CreateDataSourceManagerSpecific(parentData, (dynamic) absoluteDefinition);
		}

		protected IDataSourceManager CreateDataSourceManagerSpecific(ICS_Data parentData, DataItemDefinition d)
		{
			return new DataSourceManager(_state.ServiceProvider, d, parentData.OriginalFqlDataItemDefinitions);
		}

		protected IDataSourceManager CreateDataSourceManagerSpecific(ICS_Data parentData, CalculationDataItemDefinition cd)
		{
			return new CalculationDataSourceManager(cd, _state, parentData.IsTransformable);
		}

		protected IDataSourceManager CreateDataSourceManagerSpecific(ICS_Data parentData, YieldCurveSpreadDataItemDefinition ycDataItemDefinition)
		{
			return new YieldCurveSpreadDataSourceManager(_state, ycDataItemDefinition);
		}
	}
}
