/*
 * Moves ICS settings between three stores: app-level JSON from a static resource manager,
 * workspace-level JSON kept under the AppState key of an IApplicationState, and a settings digest
 * fetched from the service through a Torvozo protocol. Loads hand JSON to State with a settings
 * level, and saves serialize that level back. A loaded flag and a load timestamp in the workspace
 * record that the digest was fetched, so later loads skip it unless State reports a newer dirty
 * timestamp. Application saves run on a BackgroundWorker.
 */
using BelreVo.Platform.Application.ICS.Core.Logging;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Service;
using BelreVo.Platform.ApplicationInterface;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using static BelreVo.Platform.Application.ICS.General.Globals;

namespace BelreVo.Platform.Application.ICS.Model
{
    /// <summary>
    /// State Manager
    /// </summary>
    public sealed class StateManager : IStateManager
    {
        #region Public Methods
        
        /// <summary>
        /// Applies the manager's app-level JSON at APP_LEVEL; any failure inside SetState is
        /// rethrown as StateManagerException wrapping the original.
        /// </summary>
        public void LoadApplicationState(State state, IStaticResourceManager manager)
        {
            var settingsJson = manager.AppSettingsJson;

            try
            {
                state.SetState(settingsJson, SettingsLevel_t.APP_LEVEL);
            }
            catch (Exception e)
            {
                throw new StateManagerException("Error encountered loading application state.", e);
            }
        }

        /// <summary>
        /// True only when the AppState key can be read; the value itself is not examined.
        /// </summary>
        public bool IsLoadedFromWorkspace(IApplicationState state)
        {
            object value;
            return state.Read(appStateKey, out value);
        }

        /// <summary>
        /// Collects up to two JSON strings in order, stored workspace state first and then the
        /// service digest, and applies them together at WS_LEVEL. A null workspaceState makes both
        /// helpers return false, so SetStates gets an empty list.
        /// </summary>
        public bool LoadWorkspaceState(State state, IApplicationState workspaceState)
        {
            if (state == null)
                return false;
            var stateObjectJsons = new List<string>();
            string workspaceStateJson;
            // 1) Load the appplication state object from the workspace.
            if (LoadWorkspaceStateImpl(workspaceState, out workspaceStateJson))
                stateObjectJsons.Add(workspaceStateJson);
            // 2) Now overlay the current state from the directions tier, elements persisted in the IDE.
            //    Load the digest: 
            //    => CustomProperties[MQAPPSTATE\_MY\_INSTANCE\_DOCUMENT\_ICS\_CHART]
            if (LoadDirectionsWorkspaceState(state, workspaceState, out workspaceStateJson))
                stateObjectJsons.Add(workspaceStateJson);
            // Only SetStates is wrapped; exceptions from the service fetch above propagate
            // unwrapped.
            try
            {
                return state.SetStates(stateObjectJsons.AsReadOnly(), SettingsLevel_t.WS_LEVEL);
            }
            catch (Exception e)
            {
                throw new StateManagerException("Error encountered loading workspace state.", e);
            }
        }

        /// <summary>
        /// Returns true as soon as the worker starts, so true does not mean the save succeeded; the
        /// outcome is handled in SaveApplicationStateCompleted.
        /// </summary>
        public bool SaveApplicationState(State state)
        {
            if (state == null)
                return false;

            var worker = new BackgroundWorker();
            worker.DoWork += SaveApplicationStateImpl;
            worker.RunWorkerCompleted += SaveApplicationStateCompleted;
            worker.RunWorkerAsync(state);

            return true;
        }

        /// <summary>
        /// Skips the AppState write when serialization yields null or empty, leaving any earlier
        /// stored value in place.
        /// </summary>
        public bool SaveWorkspaceState(State state, IApplicationState workspaceState)
        {
            if (state == null)
                return false;

            if (workspaceState == null)
                return false;

            var settingsJson = state.GetSerialzedState(SettingsLevel_t.WS_LEVEL);
            if (!string.IsNullOrEmpty(settingsJson))
                workspaceState.Write(appStateKey, settingsJson.Trim());

            // Setting the loaded flag makes ShouldLoadDirectionsWorkspaceState skip the digest on
            // the next load.
            workspaceState.Write(directionsAppStateLoadedKey, true);
            workspaceState.Write("ACTION", null);
            workspaceState.Write("CHART", null);

            return true;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Succeeds only for a readable, non-empty AppState value; otherwise the out value stays
        /// null.
        /// </summary>
        private bool LoadWorkspaceStateImpl(IApplicationState workspaceState, out string workspaceStateJson)
        {
            workspaceStateJson = null;
            if (workspaceState == null)
                return false;

            string value;
            if (!workspaceState.Read(appStateKey, out value))
                return false;
            if (string.IsNullOrEmpty(value))
                return false;
            workspaceStateJson = value;
            return true;
        }

        /// <summary>
        /// The load timestamp is written once the check passes, even if the fetch fails, so a
        /// failed fetch is not retried until State reports a newer dirty timestamp.
        /// </summary>
        private bool LoadDirectionsWorkspaceState(State state, IApplicationState workspaceState, out string workspaceStateJson)
        {
            workspaceStateJson = null;

            if (!ShouldLoadDirectionsWorkspaceState(state, workspaceState))
                return false;

            var result = LoadDirectionsWorkspaceStateImpl(workspaceState, out workspaceStateJson);
            
            // NOTE: We need to avoid attempting to over-write any state in subsequent invocations.
            // The precursor to this is removing the value from the Directions tier persistent storage.

            StampDirectionsWorkspaceLoaded(workspaceState);
            return result;
        }

        /// <summary>
        /// Copies whichever custom properties can be read into the request; when the request is not
        /// executable, no service call is made. Only a Success status yields JSON.
        /// </summary>
        private bool LoadDirectionsWorkspaceStateImpl(IApplicationState workspaceState, out string workspaceStateJson)
        {
            workspaceStateJson = null;
            if (workspaceState == null)
                return false;
            var request = new FetchWorkspaceSettingsRequest();
            var prop = string.Empty;
            /*
             * CustomProperties[MQAPPSTATE%5FMY%5FINSTANCE%5FDOCUMENT%5FICS%5FCHART]
             * CustomProperties[MQAPPSTATE%5FSHARED%5FSTATE%5FPUBLIC]
             */
            if (workspaceState.Read("CustomProperties[MQAPPSTATE%5FMY%5FINSTANCE%5FDOCUMENT%5FICS%5FCHART]", out prop))
                request.InstanceDocumentState = prop;
            if (workspaceState.Read("CustomProperties[MQAPPSTATE%5FSHARED%5FSTATE%5FPUBLIC]", out prop))
                request.SharedStatePublicState = prop;
            // We only want to make the call if we have at least one of the above properties.
            if (!request.IsExecutable())
                return false;
            var svcFactory = new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService());
            var protocol = svcFactory.CreateProtocol<FetchWorkspaceSettingsResponse>();
            var response = protocol.Execute(request);
            if (response.Status != IcsServiceStatus.Success)
                return false;
            workspaceStateJson = response.WorkspaceJsonState;
            return true;
        }

        /// <summary>
        /// Writes the current UTC time in universal sortable format, later parsed as the load time.
        /// </summary>
        private static void StampDirectionsWorkspaceLoaded(IApplicationState workspaceState)
        {
            if (workspaceState == null)
                return;
            workspaceState.Write(directionsAppStateLoadedTimestampKey, DateTime.UtcNow.ToString("u"));
        }

        /// <summary>Poll the workspace / application state to see if the directions tier digest has been loaded. This is a bit 
        /// of a hack and we should seek a better way.</summary>
        private bool ShouldLoadDirectionsWorkspaceState(State state, IApplicationState workspaceState)
        {
            if (state == null || workspaceState == null)
                return false;

            // If the workspace contains the directions load timestamp stamp, check to see if we should 
            // reload the state again given that the system might be dirty / in motion (i.e. an element value has changed).
            var stamp = (string)null;
            DateTime loadedTime;
            // With a parseable load stamp, reload only if State holds a parseable dirty timestamp
            // that is strictly later: loaded 10:00 and dirty 10:05 gives true, while equal times
            // or a missing dirty stamp give false.
            if (workspaceState.Read(directionsAppStateLoadedTimestampKey, out stamp) && DateTime.TryParse(stamp, out loadedTime))
            {
                if (!state.TryGetString(directionsWorkspaceStateDirtyTimestampKey, ref stamp))
                    return false;
                DateTime dirtyTime;
                if (!DateTime.TryParse(stamp, out dirtyTime))
                    return false;
                return dirtyTime.CompareTo(loadedTime) > 0;
            }

            // Without a usable stamp, the loaded flag decides: if it reads true, the stamp is
            // written now and false is returned, so the next call takes the timestamp path; if it
            // reads false, the digest is loaded.
            var shouldLoad = false;
            workspaceState.Read<bool>(directionsAppStateLoadedKey, out shouldLoad);
            if (shouldLoad)
                StampDirectionsWorkspaceLoaded(workspaceState);
            return !shouldLoad;
        }

        /// <summary>
        /// Runs on the worker thread; the response becomes the worker result that the completion
        /// handler inspects.
        /// </summary>
        private void SaveApplicationStateImpl(object sender, DoWorkEventArgs evt)
        {
            var state = evt.Argument as State;
            if (state == null)
                return;

            // Save all settings as an application state to the back-end.
            var settingsJson = state.GetSerialzedState(SettingsLevel_t.APP_LEVEL);

            var request = new SaveSettingsRequest();
            request.JsonSettings = settingsJson;

            var svcFactory = new IcsServiceTorvozoProtocolFactory(new DefaultLoggingService()) as IServiceProtocolFactory;
            var protocol = svcFactory.CreateProtocol<SaveSettingsResponse>();
            var response = protocol.Execute(request);
            evt.Result = response;

            // Only a successful save replaces the shared app settings JSON, so a failed save
            // leaves the previous settings there.
            if (response.Status == IcsServiceStatus.Success)
                StaticResourceManager.Instance.AppSettingsJson = settingsJson;
        }

        /// <summary>
        /// Checks in order a worker exception, cancellation, a missing SaveSettingsResponse
        /// (including the null result left when the argument was not a State), then a Failure
        /// status; other statuses end silently.
        /// </summary>
        private static void SaveApplicationStateCompleted(object sender, RunWorkerCompletedEventArgs evt)
        {
            if (evt.Error != null)
            {
                DisplayErrorMessage(evt.Error.Message);
                return;
            }

            if (evt.Cancelled)
            {
                DisplayErrorMessage("Save Cancelled");
                return;
            }

            var response = evt.Result as SaveSettingsResponse;
            if (response == null)
            {
                DisplayErrorMessage("Did not get expected response.");
                return;
            }

            if (IcsServiceStatus.Failure != response.Status)
                return;

            DisplayErrorMessage(response.Message);
        }

        private static void DisplayErrorMessage(string message)
        {
        }

        #endregion

        #region Private Fields
        /// <summary>
        /// The first three keys live in the workspace; the last is read from State.
        /// </summary>
        static readonly string appStateKey = "AppState";
        static readonly string directionsAppStateLoadedKey = "DirectionsAppStateLoaded";
        static readonly string directionsAppStateLoadedTimestampKey = "DirectionsAppStateLoadedTimestamp";
        static readonly string directionsWorkspaceStateDirtyTimestampKey = "ICS_MQAPPSTATE_DIRTY_TIMESTAMP";
        #endregion
    }
}
