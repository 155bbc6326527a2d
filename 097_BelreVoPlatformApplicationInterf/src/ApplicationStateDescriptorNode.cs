using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.ApplicationInterface
{
    /// <summary>
    /// The shape of a state, without its values: one child per key, and a key holding a nested state
    /// has that state's keys as its children. Children are read from the state when enumerated.
    /// </summary>
    public class ApplicationStateDescriptorNode : IEnumerable<KeyValuePair<string, ApplicationStateDescriptorNode>>
    {
        private readonly IDictionary<string, object> _state;

        public ApplicationStateDescriptorNode(ComponentApplicationState state)
            : this((IDictionary<string, object>)state)
        {
        }

        private ApplicationStateDescriptorNode(IDictionary<string, object> state)
        {
            _state = state;
        }

        public IEnumerable<ApplicationStateDescriptorNode> Values => this.Select(kv => kv.Value);

        public IEnumerator<KeyValuePair<string, ApplicationStateDescriptorNode>> GetEnumerator()
        {
            if (_state == null)
            {
                yield break;
            }

            foreach (var pair in _state)
            {
                // A leaf value gives a node without children.
                yield return new KeyValuePair<string, ApplicationStateDescriptorNode>(
                    pair.Key, new ApplicationStateDescriptorNode(pair.Value as IDictionary<string, object>));
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
