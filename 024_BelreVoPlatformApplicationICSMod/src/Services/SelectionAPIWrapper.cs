using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.Interop.MidaTia;
using BelreVo.Platform.Application.ICS.Core.Threading;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.Services
{
    /// <summary>
    /// Each thread gets its own COM selection object; mutating calls are recorded so they can be
    /// replayed onto instances created later.
    /// </summary>
    public class SelectionAPIWrapper : IMidaTia
    {
        #region Fields

        /// <summary>
        ///     The unit test mode.
        /// </summary>
        private readonly bool _unitTestMode;

        /// <summary>
        ///     The local exchange.
        /// </summary>
        private string _localExchange;

        /// <summary>
        ///     The set local exchange action.
        /// </summary>
        private readonly Action _setLocalExchange;

        /// <summary>
        ///     The underlying thread local static instance.
        /// </summary>
        private readonly COMThreadLocal<IMidaTia> _idWidgetSelectionApi;

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="SelectionAPIWrapper"/> class.
        /// </summary>
        /// 
        /// <param name="unitTestMode">
        /// The unit Test Mode.
        /// </param>
        private SelectionAPIWrapper(bool unitTestMode)
        {
            _unitTestMode = unitTestMode;
            _localExchange = string.Empty;
            // The second delegate applies the current exchange and test-mode arguments to a newly
            // created per-thread instance; it reads the fields at run time, not at construction.
            _idWidgetSelectionApi = new COMThreadLocal<IMidaTia>(() => new MidaTiaClass(), () => { _idWidgetSelectionApi.Value.SetArgs(GenerateSelectionInterfaceArgs(_localExchange, _unitTestMode).ToArray()); });
            // Stored once so the same action instance is registered each time the exchange
            // changes.
            _setLocalExchange = () => { _idWidgetSelectionApi.Value.SetArgs(GenerateSelectionInterfaceArgs(_localExchange, _unitTestMode).ToArray()); };
        }

        #endregion

        #region Public Methods

        /// <summary>
        ///     Updates the local exchange.
        /// </summary>
        /// <param name="localExchange">The local exchange.</param>
        public void UpdateLocalExchange(string localExchange)
        {
            // If no COM instance exists yet, the new value is applied only when one is created,
            // through the initializer.
            _localExchange = localExchange;

            if (_idWidgetSelectionApi.IsValueCreated)
            {
                _idWidgetSelectionApi.AddAndRunAction(_setLocalExchange);
            }
        }

        #endregion

        #region Public Statics

        /// <summary>
        ///     Creates the default selection interface for unit tests.
        /// </summary>
        /// <returns>The new selection API wrapper for unit testing.</returns>
        internal static SelectionAPIWrapper CreateDefaultSelectionInterfaceForUnitTest()
        {
            return new SelectionAPIWrapper(true);
        }

        /// <summary>
        ///     Creates the default selection interface.
        /// </summary>
        /// <returns>The new selection API wrapper.</returns>
        public static SelectionAPIWrapper CreateDefaultSelectionInterface()
        {
            return new SelectionAPIWrapper(false);
        }

        #endregion

        #region Public Interface Methods

        /// <summary>
        /// Add a value to the API.
        /// </summary>
        /// 
        /// <param name="varIn">One or more value combinations.</param>
        public void AddValues(object varIn)
        {
            // Recorded for replay, so the values also reach instances created later on other
            // threads.
            Action addValuesAction = () => _idWidgetSelectionApi.Value.AddValues(varIn);
            _idWidgetSelectionApi.AddAndRunAction(addValuesAction);
        }

        /// <summary>
        /// Clear all current selections.
        /// </summary>
        public void ClearAllSelections()
        {
            Action clearAllSelectionsAction = () => _idWidgetSelectionApi.Value.ClearAllSelections();
            _idWidgetSelectionApi.AddAndRunAction(clearAllSelectionsAction);
        }

        /// <summary>
        /// Clear all current values.
        /// </summary>
        public void ClearAllValues()
        {
            // Clearing values makes earlier recorded actions irrelevant, so the replay list is
            // emptied after the clear is recorded.
            Action clearAllValuesAction = () => _idWidgetSelectionApi.Value.ClearAllValues();
            _idWidgetSelectionApi.AddAndRunAction(clearAllValuesAction);
            _idWidgetSelectionApi.ClearReplayActions();
        }

        /// <summary>
        /// Returns all values.
        /// </summary>
        /// 
        /// <param name="varOut">All values.</param>
        public void GetAllValues(out object varOut)
        {
            // The out value is captured in a closure because a lambda cannot assign an out
            // parameter directly.
            object outObject = null;
            Action getAllValuesAction = () => _idWidgetSelectionApi.Value.GetAllValues(out outObject);
            // Queries use RunAction, not AddAndRunAction, so reads are never replayed.
            _idWidgetSelectionApi.RunAction(getAllValuesAction);
            varOut = outObject;
        }

        /// <summary>
        /// Returns the indices of all selected values.
        /// </summary>
        /// 
        /// <param name="varOut">The current selection indices.</param>
        public void GetCurrentSelectionIndices(out object varOut)
        {
            object outObject = null;
            Action getCurrentSelectionIndicesAction = () => _idWidgetSelectionApi.Value.GetCurrentSelectionIndices(out outObject);
            _idWidgetSelectionApi.RunAction(getCurrentSelectionIndicesAction);
            varOut = outObject;
        }

        /// <summary>
        /// Returns the current values.
        /// </summary>
        /// 
        /// <param name="varOut">The current values.</param>
        public void GetCurrentValues(out object varOut)
        {
            object outObject = null;
            Action getCurrentValues = () => _idWidgetSelectionApi.Value.GetCurrentValues(out outObject);
            _idWidgetSelectionApi.RunAction(getCurrentValues);
            varOut = outObject;
        }

        /// <summary>
        /// Returns the indices of one or more values.
        /// </summary>
        /// 
        /// <param name="varIn">One or more values.</param>
        /// 
        /// <param name="varOut">The returned value indicies.</param>
        public void GetValues(object varIn, out object varOut)
        {
            object outObject = null;
            Action getValuesAction = () => _idWidgetSelectionApi.Value.GetValues(varIn, out outObject);
            _idWidgetSelectionApi.RunAction(getValuesAction);
            varOut = outObject;
        }

        /// <summary>
        /// Remove one or more selections.
        /// </summary>
        /// 
        /// <param name="varIn">One or more selection indicies.</param>
        public void RemoveSelections(object varIn)
        {
            Action removeSelectionsAction = () => _idWidgetSelectionApi.Value.RemoveSelections(varIn);
            _idWidgetSelectionApi.AddAndRunAction(removeSelectionsAction);
        }

        /// <summary>
        /// Remove one or more values.
        /// </summary>
        /// 
        /// <param name="varIn">One or more values.</param>
        public void RemoveValues(object varIn)
        {
            Action removeValuesAction = () => _idWidgetSelectionApi.Value.RemoveValues(varIn);
            _idWidgetSelectionApi.AddAndRunAction(removeValuesAction);
        }

        /// <summary>
        /// This method removes one or more values by their indices.
        /// </summary>
        /// 
        /// <param name="varIn">One or more indices.</param>
        public void RemoveValuesBySelectionIndices(object varIn)
        {
            Action removeValuesBySelectionIndicesAction = () => _idWidgetSelectionApi.Value.RemoveValuesBySelectionIndices(varIn);
            _idWidgetSelectionApi.AddAndRunAction(removeValuesBySelectionIndicesAction);
        }

        /// <summary>
        /// This method resets the interface.
        /// </summary>
        public void Reset()
        {
            // Reset is run without recording and then the replay list is cleared, so later
            // instances start from their initial arguments only.
            Action resetAction = () => _idWidgetSelectionApi.Value.Reset();
            _idWidgetSelectionApi.RunAction(resetAction);
            _idWidgetSelectionApi.ClearReplayActions();
        }

        /// <summary>
        /// Enables the programmatic dispatch of built-in interface commands.
        /// </summary>
        /// 
        /// <param name="varInput">One or more Belrevo.Selection API defined commands.</param>
        /// 
        /// <param name="varOutput">A value of the output type.</param>
        public void RunCommand(object varInput, out object varOutput)
        {
            // Unlike the other value-returning calls, commands are recorded for replay, since they
            // may change widget state.
            object varOut = null;
            Action runCommandAction = () => _idWidgetSelectionApi.Value.RunCommand(varInput, out varOut);
            _idWidgetSelectionApi.AddAndRunAction(runCommandAction);
            varOutput = varOut;
        }

        /// <summary>
        /// Set any arguments.
        /// </summary>
        /// 
        /// <param name="args">
        /// The args.
        /// </param>
        public void SetArgs(object args)
        {
            Action setArgsAction = () => _idWidgetSelectionApi.Value.SetArgs(args);
            _idWidgetSelectionApi.AddAndRunAction(setArgsAction);
        }

        /// <summary>
        /// Applies the selections made in the interface based on the value of SELECTION_MODE or one or more selection indices.
        /// </summary>
        /// 
        /// <param name="varIn">One or more indicies, or null to use SELECTION_MODE.</param>
        public void SetSelections(object varIn)
        {
            Action setSelectionsAction = () => _idWidgetSelectionApi.Value.SetSelections(varIn);
            _idWidgetSelectionApi.AddAndRunAction(setSelectionsAction);
        }

        /// <summary>
        /// Set one or more values.
        /// </summary>
        /// 
        /// <param name="varIn">One or more values.</param>
        public void SetValues(object varIn)
        {
            Action setValuesAction = () => _idWidgetSelectionApi.Value.SetValues(varIn);
            _idWidgetSelectionApi.AddAndRunAction(setValuesAction);
        }

        /// <summary>
        /// Sort all values.
        /// </summary>
        /// 
        /// <param name="varIn">Sorting demands.</param>
        public void SortValues(object varIn)
        {
            Action sortValuesAction = () => _idWidgetSelectionApi.Value.SortValues(varIn);
            _idWidgetSelectionApi.AddAndRunAction(sortValuesAction);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Generate an enumerable of arguments for the SelectionAPI.
        /// </summary>
        /// <param name="localExchange">
        /// The local exchange.
        /// </param>
        /// <param name="enableTestMode">
        /// The enable test mode.
        /// </param>
        /// <returns>
        /// An enumerable of arguments.
        /// </returns>
        private static IEnumerable<string> GenerateSelectionInterfaceArgs(string localExchange, bool enableTestMode)
        {
            // A null exchange is rejected; an empty exchange is allowed and simply omits the
            // LOCAL_EXCHANGE argument.
            if (localExchange == null)
            {
                throw new ArgumentNullException("localExchange");
            }

            var args = new List<string>();

            // Example: exchange "X" in test mode gives "LOCAL_EXCHANGE=X" followed by
            // "WIDGET_TEST_MODE=TRUE".
            if (string.Empty != localExchange)
            {
                // Send the local exchange.
                args.Add(string.Format("LOCAL_EXCHANGE={0}", localExchange));
            }

            if (enableTestMode)
            {
                // Send widget test mode = true.
                args.Add("WIDGET_TEST_MODE=TRUE");
            }

            return args;
        }

        #endregion
    }

}
