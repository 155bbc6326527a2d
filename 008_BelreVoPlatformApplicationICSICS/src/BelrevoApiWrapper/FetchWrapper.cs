/*
 * Routes each data-service call through one object that counts it and passes it on to one of two
 * inner wrappers. RunIcsService, IsOnline and the IRunAppWrapper form of HasCAccessCode go to the
 * run-app wrapper; all other calls go to the third-pipe wrapper. Every forwarding method first
 * increments a shared counter, then passes its arguments through and returns the inner result
 * unchanged, so GetFetchCount also counts calls whose inner call threw. CreateDefault wires in the
 * concrete wrappers, while the constructor accepts any implementations. The UI dispatcher is
 * static, so every instance shares whatever the last SetUIDispatcher call stored.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Diagnostics.Contracts;
using System.Windows.Threading;
using BelreVo.Interop.DataService;
using log4net;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.EconAnalysis;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper
{
	/// <summary>
    /// Aggregate the calls into one fetch wrapper so it is easier to track.
    /// </summary>
    public class FetchWrapper : IFetchWrapper, IRunAppWrapper, IThirdPipeWrapper
    {
        /// <summary>
        /// Static, so one value serves all FetchWrapper instances and each SetUIDispatcher call
        /// replaces it for all of them.
        /// </summary>
        private static Dispatcher _uiDispatcher;
        private static readonly ILog Log = LogManager.GetLogger ( typeof ( FetchWrapper ) );

        private readonly IRunAppWrapper _runAppWrapper;
        private readonly IThirdPipeWrapper _thirdPipeWrapper;
        /// <summary>
        /// Number of forwarded calls since construction; it is only changed through
        /// IncrementFetchCounter.
        /// </summary>
        private int _totalFetchCount;

        public static FetchWrapper CreateDefault()
        {
            return new FetchWrapper ( new RunAppWrapper(), new ThirdPipeWrapper() );
        }

        public FetchWrapper(IRunAppWrapper runAppWrapper, IThirdPipeWrapper thirdPipeWrapper)
        {
            // Both inner wrappers are required, because every forwarding method dereferences one
            // of them without a further check.
            Contract.Requires( null != runAppWrapper );
            Contract.Requires( null != thirdPipeWrapper );
            _runAppWrapper = runAppWrapper;
            _thirdPipeWrapper = thirdPipeWrapper;
        }

        public void SetUIDispatcher(Dispatcher uiDispatcher)
        {
            _uiDispatcher = uiDispatcher;
        }

        /// <summary>
        /// Calls to this method are kept only in builds that define DEBUG; there it needs
        /// SetUIDispatcher to have run first, or the null dispatcher throws.
        /// </summary>
        [Conditional("DEBUG")]
        private void CheckThread()
        {
            _uiDispatcher.CheckAccess();
        }

        private void IncrementFetchCounter()
        {
            // Interlocked keeps increments from concurrent callers on different threads from being
            // lost.
            System.Threading.Interlocked.Increment(ref _totalFetchCount);
        }

        public int GetFetchCount()
        {
            return _totalFetchCount;
        }

        #region RunAppWrapper
        /// <summary>
        /// The array is passed by ref straight through, so if the inner call replaces it, the
        /// caller sees the new array.
        /// </summary>
        public object RunIcsService(ref object [] argsArray)
        {
            IncrementFetchCounter();
            return _runAppWrapper.RunIcsService(ref argsArray);
        }

        /// <summary>
        /// Explicit implementation, reachable only through an IRunAppWrapper reference; the
        /// IThirdPipeWrapper method with the same name goes to the other wrapper.
        /// </summary>
        bool IRunAppWrapper.HasCAccessCode(string code)
        {
            IncrementFetchCounter ();
            return _runAppWrapper.HasCAccessCode ( code );
        }

        #endregion

        #region StandAloneWrapper

        public IResponse GetSnapshotServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters)
        {
            Contract.Requires(requestParameters != null);

            IncrementFetchCounter();
            return _thirdPipeWrapper.GetSnapshotServiceResponse(requestParameters);
        }

        public IResponse GetTickHistory(IEnumerable<ThirdPipeRequestParameter> requestParameters)
        {
            Contract.Requires(null != requestParameters);

            IncrementFetchCounter();
            return _thirdPipeWrapper.GetTickHistory(requestParameters);
        }

        public IResponse GetChartingServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters)
        {
            Contract.Requires(null != requestParameters);

            IncrementFetchCounter();
            return _thirdPipeWrapper.GetChartingServiceResponse(requestParameters);
        }

        public IResponse ResolveBenchmarks(IEnumerable<ThirdPipeRequestParameter> requestParameters)
        {
            Contract.Requires(null != requestParameters);
            IncrementFetchCounter();
            return _thirdPipeWrapper.ResolveBenchmarks(requestParameters);
        }

        public IResponse ExecuteIcsServiceMethod(IEnumerable<ThirdPipeRequestParameter> requestParameters)
        {
            Contract.Requires(null != requestParameters);

            IncrementFetchCounter();
            return _thirdPipeWrapper.ExecuteIcsServiceMethod(requestParameters);
        }

        public IResponse RequestWFSFile(string filePath)
        {
            Contract.Requires(null != filePath);

            IncrementFetchCounter();
            return _thirdPipeWrapper.RequestWFSFile(filePath);
        }

        public IResponse GetIntradayLimits()
        {
            IncrementFetchCounter();
            return _thirdPipeWrapper.GetIntradayLimits();
        }

        /// <summary>
        /// Uses the FQLDLL request and response types rather than the DataService IResponse that
        /// the other methods return.
        /// </summary>
        public BelreVo.Interop.FQLDLL.IResponse FetchFql(BelreVo.Interop.FQLDLL.IRequestBase req)
        {
            IncrementFetchCounter();
            return _thirdPipeWrapper.FetchFql(req);
        }

        public IResponse GetUserSettingsForSection(string sectionId)
        {
            IncrementFetchCounter();
            return _thirdPipeWrapper.GetUserSettingsForSection(sectionId);
        }

        bool IThirdPipeWrapper.HasSuperClientAccess()
        {
            IncrementFetchCounter();
            return _thirdPipeWrapper.HasSuperClientAccess();
        }

        /// <summary>
        /// Explicit implementation for IThirdPipeWrapper; the same code passed through
        /// IRunAppWrapper is checked by the run-app wrapper instead.
        /// </summary>
        bool IThirdPipeWrapper.HasCAccessCode(string code)
        {
            IncrementFetchCounter();
            return _thirdPipeWrapper.HasCAccessCode ( code );
        }

        public IResponse ExecuteEaServiceMethod(EaServiceRequest request)
        {
            IncrementFetchCounter ();
            return _thirdPipeWrapper.ExecuteEaServiceMethod ( request );
        }

        #endregion

	    /// <summary>
	    /// Checking connectivity also counts as a fetch.
	    /// </summary>
	    public bool IsOnline()
	    {
            IncrementFetchCounter();
            return _runAppWrapper.IsOnline();
	    }

	    public IResponse GetMarketTime(string ticker, string reqId)
	    {
	        IncrementFetchCounter();
            return _thirdPipeWrapper.GetMarketTime(ticker, reqId);
	    }
    }
}
