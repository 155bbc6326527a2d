using System.Collections;
using System.Collections.Generic;
using BelreVo.Interop.MelsaTor;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// The properties of one active portfolio, kept in the host's map so they can be handed back
    /// to the host unchanged.
    /// </summary>
    public class PortfolioProperties : IEnumerable<KeyValuePair<string, object>>
    {
        private readonly ApplicationState _state;

        public PortfolioProperties(IArgsMap map)
        {
            ArgsMap = map;
            _state = new ApplicationState(map);
        }

        internal IArgsMap ArgsMap { get; private set; }

        /// <summary>
        /// A missing key reads as null.
        /// </summary>
        public object this[string key]
        {
            get { return _state[key]; }
            set { _state[key] = value; }
        }

        public IEnumerator<KeyValuePair<string, object>> GetEnumerator()
        {
            return _state.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
