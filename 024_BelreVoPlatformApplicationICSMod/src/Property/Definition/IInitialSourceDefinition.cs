/*
 * Declares an equatable definition built around a formula string; With takes a new formula and
 * returns a definition, and the interface gives no setter for Formula, so changes go through With.
 */
using System;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Series;
using BelreVo.Platform.Application.ICS.Model.Property.Definition;
using BelreVo.Platform.Application.ICS.Model.Proxies;
using BelreVo.Platform.Application.ICS.Model.Sliders;
using BelreVo.Platform.Application.ICS.Model.TechnicalParameters;
using log4net;
using Newtonsoft.Json;
using BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data.DataSource;
using BelreVo.Platform.Application.ICS.Model.Property.DataSources;

namespace BelreVo.Platform.Application.ICS.Model.Property.Definition
{
    public interface IInitialSourceDefinition : IEquatable<IInitialSourceDefinition>
    {
        string Formula { get; }

        IInitialSourceDefinition With(string formula);
    }
}
