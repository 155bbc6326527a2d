/*
 * Copies a cached connector's format into a new schema ConnectorFormat, keeping only the fields
 * the query asks for. The query's Where clause is compiled, and when it is present it must match
 * the cached data or the method returns null. Scalar fields are copied only when their query flag
 * is exactly true, so a flag that is null or false leaves that output field null. The shapes at
 * the two ends are passed to ShapeExtractor with their own sub-queries, so one query can also
 * reach into the connected shapes.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.InteropDefinitions.Querying;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Querying.Queries;


namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.V2.Extractors
{
    public static class ConnectorFormatExtractor
    {
        
        internal static BelreVo.OfficeExtractor.PowerPoint.Core.V2.Schema.ConnectorFormat ExtractConnectorFormat(ICachedConnectorFormat cached, ConnectorFormatQuery query)
        {
            if (cached == null || query == null)
            {
                return null;
            }

            CompiledConnectorFormatWhere filter = CompiledConnectorFormatWhere.From(query.Where);
            // When From gives null there is no condition to meet. A rejected match falls through
            // to the final null, which callers cannot tell apart from a null input.
            if (filter == null || filter.Matches(cached))
            {
                ConnectorFormat populated = new ConnectorFormat();
                
                populated.Type = (query.Type == true) ? cached.Type : null;

                populated.BeginConnected = (query.BeginConnected == true) ? cached.BeginConnected : null;

                populated.BeginConnectionSite = (query.BeginConnectionSite == true) ? cached.BeginConnectionSite : null;

                populated.EndConnected = (query.EndConnected == true) ? cached.EndConnected : null;

                populated.EndConnectionSite = (query.EndConnectionSite == true) ? cached.EndConnectionSite : null;

                populated.BeginConnectedShape = ShapeExtractor.ExtractShape(cached.BeginConnectedShape, query.BeginConnectedShape);
                
                populated.EndConnectedShape = ShapeExtractor.ExtractShape(cached.EndConnectedShape, query.EndConnectedShape);


                return populated;
            }

            return null;

            
        }
    }
}
