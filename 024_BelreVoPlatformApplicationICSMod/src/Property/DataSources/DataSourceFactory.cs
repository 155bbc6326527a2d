/*
 * Builds an updatable data source from an initial source definition by checking its concrete type:
 * PlainTextDefinition becomes a PlainTextDataSource, FqlDefinition becomes an FqlDataSource bound
 * to the ticker, and any other definition type throws NotImplementedException.
 */
using BelreVo.Platform.Application.ICS.Model.Property.DataSources;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.Property.DataSources
{
    public static class DataSourceFactory
    {
        public static ICanUpdateSource CreateDataSource(IInitialSourceDefinition sourceDefinition, string ticker)
        {
            Contract.Requires(sourceDefinition != null);
            Contract.Requires(ticker != null);

            ICanUpdateSource result;

            // Only the FqlDefinition branch uses the ticker, but the contract still requires it to
            // be non-null for both kinds.
            if (sourceDefinition is PlainTextDefinition)
            {
                result = new PlainTextDataSource(sourceDefinition as PlainTextDefinition);

            }
            else if (sourceDefinition is FqlDefinition)
            {
                result = new FqlDataSource(sourceDefinition as FqlDefinition, ticker);
            }
            else
            {
                throw new System.NotImplementedException("Unknown type of ISourceDefinition");
            }
            return result;
        }
    }
}
