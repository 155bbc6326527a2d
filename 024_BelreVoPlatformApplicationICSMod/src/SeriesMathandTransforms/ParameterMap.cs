/*
 * Keeps a transformation's parameters keyed by integer index and converts them to and from
 * ParameterMapSerializationProxy. AddParam inserts or replaces an entry, while UpdateParam changes
 * only the value of an index that already exists.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public class ParameterMap
    {
        private readonly Dictionary<int, Parameter> _params = new Dictionary<int, Parameter>();

        public ParameterMap()
        {
        }

        public ParameterMap(ParameterMapSerializationProxy serializationProxy)
        {
            Contract.Requires(serializationProxy != null);
            _params = new Dictionary<int, Parameter>();
            _params = new Dictionary<int, Parameter>();
            foreach (var pair in serializationProxy.Params)
            {
                // Add throws on a duplicate key, but the keys come from the proxy's dictionary, so
                // each one is unique.
                _params.Add(pair.Key, new Parameter(pair.Value));
            }   
        }

        public IEnumerable<KeyValuePair<int, Parameter>> Params
        {
            get
            {
                return _params.AsEnumerable();
            }
        }


        public void AddParam(int index, string name, string value)
        {
            Contract.Requires(value != null);
            // Indexer assignment replaces any existing entry, so calling AddParam twice with index
            // 1 keeps only the second parameter.
            _params[index] = new Parameter {Name = name, Value = value};
        }

        public void UpdateParam(int index, string value)
        {
            Parameter p;
            // An unknown index is ignored and no parameter is created, so callers must AddParam an
            // index before they update it.
            if (_params.TryGetValue(index, out p))
            {
                p.Value = value;
            }
        }
    }
}
