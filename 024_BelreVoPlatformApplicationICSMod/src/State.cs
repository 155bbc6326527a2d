/*
 * Keeps key/value settings at two levels, application and workspace, each held in its own
 * JsonState, and guards every access with one lock. Writers pick a level, workspace by default;
 * readers look in workspace first and then application, stopping at the first level that has the
 * key. Each write or state replacement first advances a revision number, so callers can compare
 * GetStateId values to tell whether settings have changed. Whole levels can be replaced from one
 * JSON string, or from several merged in order, and serialized back, compact or indented.
 */
using System.Collections.ObjectModel;
using System.ComponentModel.Composition;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.ApplicationInterface;
using SettingsLevel_t = BelreVo.Platform.Application.ICS.General.Globals.SettingsLevel_t;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// MEF creates a single shared instance per container and exports it under the State type.
    /// </summary>
    [PartCreationPolicy(CreationPolicy.Shared)]
    [Export(typeof (State))]
    public sealed class State
    {
        /// <summary>
        /// Static lock and counter: revision numbers come from one sequence shared by every State
        /// instance in the process.
        /// </summary>
        private static object _revisionLock = new object();
        private static int _stateRevisionNumber = 0;
        /// <summary>
        /// Last revision given to this instance; it is read without a lock.
        /// </summary>
        private int _currentStateRevisionNumber;

        private readonly JsonState m_appState = new JsonState();
        private readonly JsonState m_workspaceState = new JsonState();

        private object _stateLock = new object();
        private class Globals
        {
            // The order in which to evaluate state type when trying to get an attribute
            public static SettingsLevel_t[] stateTypeEvalOrder = { SettingsLevel_t.WS_LEVEL, SettingsLevel_t.APP_LEVEL };
        }

        public State()
        {
        }

        public int GetStateId()
        {
            return _currentStateRevisionNumber;
        }

        /// <summary>
        /// The revision lock is taken on its own and released before _stateLock is taken, so the
        /// two locks are never held together.
        /// </summary>
        private void StateUpdated()
        {
            lock (_revisionLock)
            {
                // Post-increment: the first update anywhere gives revision 0 and moves the shared
                // counter to 1, so the next update gives 1.
                _currentStateRevisionNumber = _stateRevisionNumber++;
            }
        }

        /// <summary>
        /// The revision advances before the level is resolved, even when stateType maps to no level
        /// and nothing is written.
        /// </summary>
        public void SetBool(string key, bool value, SettingsLevel_t stateType = SettingsLevel_t.WS_LEVEL)
        {
            StateUpdated();
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return;
                }
                state.SetBool(key, value);
            }
        }

        /// <summary>
        /// Looks in workspace, then application. The first level that has the key decides the
        /// result, even if reading it as a bool fails; the other level is not tried. Returns false
        /// when neither level has the key.
        /// </summary>
        public bool TryGetBool(string key, ref bool value)
        {
            lock (_stateLock)
            {
                foreach (var stateType in Globals.stateTypeEvalOrder)
                {
                    var state = GetSettingsState(stateType);
                    if ((state != null) && (state.ElementExists(key)))
                    {
                        return state.TryGetBool(key, ref value);
                    }
                }
            }
            return false;
        }

        public void SetInt(string key, int value, SettingsLevel_t stateType = SettingsLevel_t.WS_LEVEL)
        {
            StateUpdated();
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return;
                }
                state.SetInt(key, value);
            }
        }

        public bool TryGetInt(string key, ref int value)
        {
            lock (_stateLock)
            {
                foreach (var stateType in Globals.stateTypeEvalOrder)
                {
                    var state = GetSettingsState(stateType);
                    if ((state != null) && (state.ElementExists(key)))
                    {
                        // Once a level has the key, the caller's incoming value is replaced with
                        // NA.Val before the read.
                        value = (int)NA.Val;
                        return state.TryGetInt(key, ref value);
                    }
                }
            }
            return false;
        }

        public void SetString(string key, string value, SettingsLevel_t stateType = SettingsLevel_t.WS_LEVEL)
        {
            StateUpdated();
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return;
                }
                state.SetString(key, value);
            }
        }

        public bool TryGetString(string key, ref string value)
        {
            lock (_stateLock)
            {
                foreach (var stateType in Globals.stateTypeEvalOrder)
                {
                    var state = GetSettingsState(stateType);
                    if ((state != null) && (state.ElementExists(key)))
                    {
                        return state.TryGetString(key, ref value);
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Replaces the chosen level with the parsed string. Returns false for an unknown level or
        /// when JsonState rejects the string; the revision has advanced in both cases.
        /// </summary>
        public bool SetState(string stateString, SettingsLevel_t stateType)
        {
            StateUpdated();
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return false;
                }
                return state.SetStateString(stateString);
            }
        }

        /// <summary>
        /// A null or empty list returns false before the revision changes.
        /// </summary>
        public bool SetStates(ReadOnlyCollection<string> stateStrings, SettingsLevel_t stateType)
        {
            if (stateStrings == null) { return false; }
            if (stateStrings.Count < 1) { return false; }

            StateUpdated();
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return false;
                }
                // Strings are combined in a scratch JsonState: the first is set and each later one
                // is merged on top, in list order.
                var mergedState = new JsonState();
                for (var i = 0; i < stateStrings.Count; ++i)
                {
                    string stateString = stateStrings[i];
                    if (i == 0)
                    {
                        // Any string that fails to parse or merge ends the call with false, before
                        // the target level is changed.
                        if (!mergedState.SetStateString(stateString)) { return false; }
                    }
                    else
                    {
                        if (!mergedState.MergeStateString(stateString)) { return false; }
                    }
                }

                // The target level is replaced only after every string has merged, by
                // round-tripping the merged result through its string form.
                return state.SetStateString(mergedState.GetStateString());
            }
        }

        public string GetSerialzedState(SettingsLevel_t stateType)
        {
            return GetSerialzedStateImpl(stateType, false);
        }

        public string GetPrettySerialzedState(SettingsLevel_t stateType)
        {
            return GetSerialzedStateImpl(stateType, true);
        }

        /// <summary>
        /// Removes a key from one level only; unlike the setters it does not advance the revision.
        /// </summary>
        public bool RemoveStateKey(string key, SettingsLevel_t stateType)
        {
            lock (_stateLock)
            {
                var state = GetSettingsState(stateType);
                if (state == null)
                {
                    return false;
                }
                return state.RemoveKey(key);
            }
        }

        /// <summary>
        /// Returns an empty string for an unknown level; otherwise the level is serialized inside
        /// the lock, either indented or compact.
        /// </summary>
        private string GetSerialzedStateImpl(SettingsLevel_t stateType, bool prettyPrint)
        {
            string state;
            lock (_stateLock)
            {
                var settingsState = GetSettingsState(stateType);
                if (settingsState == null)
                {
                    return "";
                }
                if (prettyPrint)
                {
                    state = settingsState.GetStateAsPrettyPrintedString();
                }
                else
                {
                    state = settingsState.GetStateString();
                }
            }
            return state;
        }

        /// <summary>
        /// Only the two known levels map to a store; any other value gives null, which every caller
        /// checks for.
        /// </summary>
        private JsonState GetSettingsState(SettingsLevel_t stateType)
        {
            switch (stateType)
            {
                case SettingsLevel_t.APP_LEVEL:
                    return m_appState;
                case SettingsLevel_t.WS_LEVEL:
                    return m_workspaceState;
                default:
                    return null;
            }
        }
    }
}
