using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.ICS_Data_Fetcher.BelrevoApiWrapper
{
    using System.Collections.Generic;
    using EconAnalysis;
    using BelreVo.Interop.DataService;
    using BelreVo.Interop.EvdaRex;
    using FdfApiWrapper;
    using SnapshotService;

    /// <summary>
    /// Interface that defines the ThirdPipeWrapper class.
    /// </summary>
    public interface IThirdPipeWrapper
    {
        //List of methods that belongs to this interface
        #region Methods

        /// <summary>
        /// Returns the status of the Superuser bit.
        /// </summary>
        /// <returns>Returns a boolean value indicating Superclient access</returns>
        bool HasSuperClientAccess();

        /// <summary>
        /// Checks whether the user has the given access code.
        /// </summary>
        /// <param name="code">The access code.</param>
        /// <returns>Returns a boolean value indicating access of the respective code.</returns>
        bool HasCAccessCode(string code);

        /// <summary>
        /// Invokes a BelreVo Data Services method to get Snapshot data.
        /// </summary>
        /// <param name="requestParameters">List of snapshot parameters.</param>
        /// <returns>Returns the response of a data service method.</returns>
        IResponse GetSnapshotServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters);

        /// <summary>
        /// Invokes a BelreVo Data Services method to get Tick History data.
        /// </summary>
        /// <param name="requestParameters">List of TickHistory parameters.</param>
        /// <returns>Returns the response of a data service method.</returns>
        IResponse GetTickHistory(IEnumerable<ThirdPipeRequestParameter> requestParameters);

        /// <summary>
        /// Invokes a BelreVo Data Services method to get Charts data.
        /// </summary>
        /// <param name="requestParameters">List of Charts parameters.</param>
        /// <returns>Returns the response of a data service method.</returns>
        IResponse GetChartingServiceResponse(IEnumerable<ThirdPipeRequestParameter> requestParameters);

        /// <summary>
        /// This function requests the benchmark ticker of one or more seucurities.
        /// </summary>
        /// <param name="requestParameters">benchmark request parameters</param>
        /// <returns> Response string that contains the benchmarks </returns>
        IResponse ResolveBenchmarks(IEnumerable<ThirdPipeRequestParameter> requestParameters);

        /// <summary>
        /// This function requests the WFS file and stores it at the location provided in filepath
        /// </summary>
        /// <param name="filePath">Path on which WFS file needs to be saved</param>
        /// <returns>Data service response of the WFS file request</returns>
        IResponse RequestWFSFile(string filePath);

        /// <summary>
        /// This function will return snapshot and tick history limits togather
        /// </summary>
        /// <returns>Returns dataservice response which will be used inside SendMessage function in ICS Message Handler.</returns>
        IResponse GetIntradayLimits();

        /// <summary>
        /// Get user settings for a user defined Id of the section
        /// </summary>
        /// <param name="sectionId">The section Id for whiich settings needs to be retrieved</param>
        /// <returns>User Settings response for the section ID</returns>
        IResponse GetUserSettingsForSection(string sectionId);

        /// <summary>
        /// This function creates a belrevo fql request according to the request and returns the response by passing it to suitable method
        /// </summary>
        /// <param name="req">the Request</param>
        /// <returns>IResponse object containing results of the Fql Request</returns>
        BelreVo.Interop.FQLDLL.IResponse FetchFql(BelreVo.Interop.FQLDLL.IRequestBase req);

        /// <summary>
        /// This function creates belrevo datasevice request object from the request parameters and returns the response
        /// </summary>
        /// <param name="requestParameters">request parameters from which request will be created</param>
        /// <returns>IResponse object containing results of the data service Request</returns>
        IResponse ExecuteIcsServiceMethod(IEnumerable<ThirdPipeRequestParameter> requestParameters);

        /// <summary>
        /// Executes a call to econAnalysis DataService
        /// </summary>
        /// <param name="request">Request containing all necessary parameters to construct the call to the EcoAnalysys service</param>
        /// <returns>EconAnalysys API response</returns>
        IResponse ExecuteEaServiceMethod(EaServiceRequest request);

        /// <summary>
        /// Get market time for the given ticker.
        /// </summary>
        /// <param name="ticker">tTcker for which market time needs to be requested.</param>
        /// <param name="reqId">Request ID for which IDCentral is making this request.</param>
        /// <returns>DataService request object</returns>
        IResponse GetMarketTime(string ticker, string reqId);

        #endregion
    }
}
