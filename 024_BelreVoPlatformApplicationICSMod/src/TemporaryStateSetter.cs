using System;
using System.Collections.Generic;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// Disposable class to restore the ICS state variables after being inside the using block
    /// </summary>
    public class TemporaryStateSetter : IDisposable
    {
        private readonly ICS_State _state;
        /// <summary>
        /// Holds the value each key had before the override, so Dispose can put it back.
        /// </summary>
        private readonly IDictionary<string, string> _resetVals = new Dictionary<string, string>();

        /// <summary>
        /// Set all the ICS state variables to the keysToTempValues on construction
        /// </summary>
        /// <param name="keysToTempValues">ICS state variables to set and their new values</param>
        /// <param name="state">the ICS state object</param>
        public TemporaryStateSetter(IDictionary<string, string> keysToTempValues, ICS_State state)
        {
            if (state == null)
            {
                throw new ArgumentNullException("state");
            }
            if (keysToTempValues == null)
            {
                throw new ArgumentNullException("keysToTempValues");
            }
            _state = state;
            // Foreach state variable stored it's current value, and then set it to the temp value provided
            _resetVals = new Dictionary<string, string>(keysToTempValues.Count);
            foreach (var keyToTemp in keysToTempValues)
            {
                // The old value is read before it is overwritten; if the same dictionary held a
                // duplicate key, Add would throw only after the state was already changed.
                var oldVal = _state.GetVariable(keyToTemp.Key);
                _state.SetGlobalVariable(keyToTemp.Key, keyToTemp.Value);
                _resetVals.Add(keyToTemp.Key, oldVal);
            }
        }

        /// <summary>
        /// Sets all the ICS variables back to their original values pre construction
        /// </summary>
        public void Dispose()
        {
            //reset all state variables back to their original values pre construction
            foreach (var keyToOld in _resetVals)
            {
                // Restores the old values as global variables, even where the earlier value came
                // from a narrower scope.
                _state.SetGlobalVariable(keyToOld.Key, keyToOld.Value);
            }
        }
    }
}
