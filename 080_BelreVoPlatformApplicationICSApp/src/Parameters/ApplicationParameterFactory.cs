/*
 * Central registry that maps each parameter type to its descriptor and each descriptor to a
 * constructor for the chart or plot it applies to. The static constructor fills three tables and
 * cross-checks them before any member can be used, so later lookups and factory calls can rely on
 * the tables matching. Callers resolve a descriptor by id string or by type, or ask for a full set
 * of fresh parameter objects for a ChartProxy or PlotProxy.
 */
using System;
using System.IO;
using System.Linq;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Model.Proxies;

namespace BelreVo.Platform.Application.ICS.Application.Parameters
{
    public static class ApplicationParameterFactory
    {
        static ApplicationParameterFactory()
        {
            // Keyed by the concrete parameter type; its values also serve as the master list
            // behind AllDescriptors.
            _idToDescriptor = new Dictionary<Type, ApplicationParameterDescriptor>
            {
                { typeof(PrimaryIdentifierParameter), PrimaryIdentifierParameter.Descriptor },
                { typeof(ComparisonIdentifierParameter), ComparisonIdentifierParameter.Descriptor },
                { typeof(SpreadIdentifierParameter), SpreadIdentifierParameter.Descriptor },
                { typeof(ChartStartDateParameter), ChartStartDateParameter.Descriptor },
                { typeof(ChartEndDateParameter), ChartEndDateParameter.Descriptor },
                { typeof(ChartFrequencyParameter), ChartFrequencyParameter.Descriptor },
                { typeof(ChartCurrencyParameter), ChartCurrencyParameter.Descriptor },
                { typeof(PriceChangeMonitorParameter), PriceChangeMonitorParameter.Descriptor },
                { typeof(RelativeIdentifierParameter), RelativeIdentifierParameter.Descriptor },
                { typeof(PeriodToolbarParameter), PeriodToolbarParameter.Descriptor }
            };
            // Nine chart-scoped constructors; each call builds a new parameter bound to the chart
            // it is given.
            _chartFactories = new Dictionary<ApplicationParameterDescriptor, Func<ChartProxy, ChartParameter>>
            {
                { PrimaryIdentifierParameter.Descriptor, c => new PrimaryIdentifierParameter(c) },
                { ComparisonIdentifierParameter.Descriptor, c => new ComparisonIdentifierParameter(c) },
                { SpreadIdentifierParameter.Descriptor, c => new SpreadIdentifierParameter(c) },
                { ChartStartDateParameter.Descriptor, c => new ChartStartDateParameter(c) },
                { ChartEndDateParameter.Descriptor, c => new ChartEndDateParameter(c) },
                { ChartFrequencyParameter.Descriptor, c => new ChartFrequencyParameter(c) },
                { ChartCurrencyParameter.Descriptor, c => new ChartCurrencyParameter(c) },
                { PriceChangeMonitorParameter.Descriptor, c => new PriceChangeMonitorParameter(c) },
                { PeriodToolbarParameter.Descriptor, c => new PeriodToolbarParameter(c) }
            };
            _plotFactories = new Dictionary<ApplicationParameterDescriptor, Func<PlotProxy, PlotParameter>>
            {
                { RelativeIdentifierParameter.Descriptor, p => new RelativeIdentifierParameter(p) }
            };

            // Every descriptor in the type table must have a constructor in the table for its
            // scope; a scope that is neither Chart nor Plot passes this loop unchecked. Because
            // the throw happens inside a static constructor, the runtime wraps it in a
            // TypeInitializationException, and every later use of the class fails the same way.
            foreach (var descriptor in _idToDescriptor.Values)
            {
                if (descriptor.Scope == ParameterScope.Chart && !_chartFactories.ContainsKey(descriptor))
                {
                    throw new InvalidDataException("Required metadata missing for parameter '" + descriptor.Id + "'");
                }

                if (descriptor.Scope == ParameterScope.Plot && !_plotFactories.ContainsKey(descriptor))
                {
                    throw new InvalidDataException("Required metadata missing for parameter '" + descriptor.Id + "'");
                }
            }

            // This is the reverse check: every constructor key must also be listed in the type
            // table. Contains compares with the descriptor's Equals, so matching by Id is enough.
            foreach (var descriptor in _chartFactories.Keys.Concat(_plotFactories.Keys))
            {
                if (!_idToDescriptor.Values.Contains(descriptor))
                {
                    throw new InvalidDataException("Required metadata missing for parameter '" + descriptor.Id + "'");
                }
            }
        }

        private static readonly IDictionary<Type, ApplicationParameterDescriptor> _idToDescriptor;
        private static readonly IDictionary<ApplicationParameterDescriptor, Func<ChartProxy, ChartParameter>> _chartFactories;
        private static readonly IDictionary<ApplicationParameterDescriptor, Func<PlotProxy, PlotParameter>> _plotFactories;

        public static IEnumerable<ApplicationParameterDescriptor> AllDescriptors
        {
            get
            {
                return _idToDescriptor.Values;
            }
        }

        /// <summary>
        /// Scans all registered descriptors for an exact, case-sensitive Id match. An unknown id
        /// throws KeyNotFoundException rather than returning null.
        /// </summary>
        public static ApplicationParameterDescriptor GetDescriptor(string id)
        {
            Contract.Requires(id != null);

            var result = AllDescriptors.FirstOrDefault(p => p.Id == id);
            if (result == null)
            {
                throw new KeyNotFoundException("'" + id + "' is not a known parameter");
            }

            return result;
        }

        /// <summary>
        /// Looks up the exact type only. A subclass of a registered parameter type is not found and
        /// throws KeyNotFoundException.
        /// </summary>
        public static ApplicationParameterDescriptor GetDescriptor(Type paramType)
        {
            Contract.Requires(paramType != null);

            ApplicationParameterDescriptor result;
            if (!_idToDescriptor.TryGetValue(paramType, out result))
            {
                throw new KeyNotFoundException("Type '" + paramType + "' is not a known parameter type");
            }

            return result;
        }


        #region "Chart parameter factory"

        /// <summary>
        /// Runs every chart factory once and copies the results into an array. Enumerating the
        /// result twice therefore yields the same objects instead of constructing new ones.
        /// </summary>
        public static IEnumerable<ChartParameter> CreateParameters(ChartProxy chart)
        {
            Contract.Requires(chart != null);
            return _chartFactories.Values.Select(f => f(chart)).ToArray();
        }

        public static ChartParameter CreateParameter(ApplicationParameterDescriptor param, ChartProxy chart)
        {
            Contract.Requires(param != null);
            Contract.Requires(chart != null);
            Contract.Requires(param.Scope == ParameterScope.Chart);

            // Only descriptors present in the chart table resolve here. A Chart-scoped descriptor
            // that is not registered makes the indexer throw KeyNotFoundException, even though the
            // scope precondition holds.
            return _chartFactories[param](chart);
        }

        #endregion


        #region "Plot parameter factory"

        public static IEnumerable<PlotParameter> CreateParameters(PlotProxy plot)
        {
            Contract.Requires(plot != null);
            // Follows the same pattern for plots. With the single registered plot constructor,
            // this yields one RelativeIdentifierParameter.
            return _plotFactories.Values.Select(f => f(plot)).ToArray();
        }
        
        public static PlotParameter CreateParameter(ApplicationParameterDescriptor param, PlotProxy plot)
        {
            Contract.Requires(param != null);
            Contract.Requires(plot != null);
            Contract.Requires(param.Scope == ParameterScope.Plot);

            return _plotFactories[param](plot);
        }

        #endregion
    }
}
