using System.Collections.Generic;

namespace RtdServer
{
    /// <summary>
    /// A one-to-one map that is looked up from either side (the Datafeed's request tags and the
    /// subscriptions they answer). Adding a key or value that is already mapped throws.
    /// </summary>
    public class BiDictionary<TFirst, TSecond>
    {
        private readonly Dictionary<TFirst, TSecond> _firstToSecond = new Dictionary<TFirst, TSecond>();
        private readonly Dictionary<TSecond, TFirst> _secondToFirst = new Dictionary<TSecond, TFirst>();

        public void Add(TFirst first, TSecond second)
        {
            if (_firstToSecond.ContainsKey(first) || _secondToFirst.ContainsKey(second))
                throw new System.ArgumentException("Duplicate first or second key");
            _firstToSecond.Add(first, second);
            _secondToFirst.Add(second, first);
        }

        public bool TryGetByFirst(TFirst first, out TSecond second)
        {
            return _firstToSecond.TryGetValue(first, out second);
        }

        public bool TryGetBySecond(TSecond second, out TFirst first)
        {
            return _secondToFirst.TryGetValue(second, out first);
        }

        public void Remove(TFirst first)
        {
            TSecond second;
            if (_firstToSecond.TryGetValue(first, out second))
            {
                _firstToSecond.Remove(first);
                _secondToFirst.Remove(second);
            }
        }

        public void Clear()
        {
            _firstToSecond.Clear();
            _secondToFirst.Clear();
        }
    }
}
