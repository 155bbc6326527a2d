/*
 * Declares read-only access to a series' transformations, a named transformable item, and the
 * visibility states of a transformation.
 */
using System;
using System.Collections.ObjectModel;
using System.Security.Policy;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using log4net;
using log4net.Repository.Hierarchy;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public interface IReadOnlySeriesTransformationsList
    {
        ReadOnlyCollection<Transformation> Transformations { get; }
            
    }

    public interface ITransformable
    {
        String Name { get;}

    }

    /// <summary>
    /// The converter attribute sits on the enum type itself, so Newtonsoft.Json uses it for every
    /// property of this type without a per-property attribute.
    /// </summary>
    [JsonConverter(typeof(EnumJsonConverter<TranformationVisiblity>))]
    public enum TranformationVisiblity { visible, hidden, innerOnly };
}
