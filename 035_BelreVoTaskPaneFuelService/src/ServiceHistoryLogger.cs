/*
 * Keeps a bounded in-memory history of service calls and announces each one. DataDirectService
 * builds a ServiceHistoryRecord from a finished ServiceResult and passes it to
 * ReportServiceRequest. That method logs the record, appends it when history is enabled, trims the
 * oldest entry and raises ServiceRequestReported. All of this state is static and shared across
 * the process.
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace BelreVo.TaskPane.FuelService
{
    // <summary>
    //    Helper class for storing details about a service request/response pair.
    // </summary>
    public class ServiceHistoryRecord
    {
        // <summary>
        //    Time when the request was made.
        // </summary>
        public DateTime Time { get; set; }

        // <summary>
        //    Id of the service.
        // </summary>
        public string ServiceId { get; set; }

        // <summary>
        //    Request(input string).
        // </summary>
        public string Request { get; set; }

        // <summary>
        //    Type of service invoked.
        // </summary>
        public string ServiceType { get; set; }

        // <summary>
        //    Response(output data).
        // </summary>
        public ServiceResult Result { get; set; }

        // <summary>
        //    Time taken to satisfy the request.
        // </summary>
        public TimeSpan ElapsedTime { get; set; }

        /// <summary>
        /// Copies transfer type and time from the result, so result must not be null.
        /// </summary>
        public ServiceHistoryRecord(DateTime time, string serviceId, string request, ServiceResult result)
        {
            Time = time;
            ServiceId = serviceId;
            Request = request;
            ServiceType = result.TransferType;
            Result = result;
            ElapsedTime = result.TransferTime;
        }
    }

    public class ServiceHistoryRecordEventArgs : EventArgs
    {

        public ServiceHistoryRecord ServiceHistoryRecord { get; set; }

        public ServiceHistoryRecordEventArgs(ServiceHistoryRecord record)
        {
            this.ServiceHistoryRecord = record;
        }

    }

    // Class to capture service request information.

    public static class ServiceHistoryLogger
    {
        /// <summary>
        /// Turns history on with a cap. Until this is called, records are logged and announced but
        /// not stored.
        /// </summary>
        public static void Enable(int entriesToKeep)
        {
            KeepHistory = true;
            EntriesToKeep = entriesToKeep;
        }

        public static bool KeepHistory
        {
            get;
            set;
        }

        public static int EntriesToKeep
        {
            get;
            set;
        }

        /// <summary>
        /// A public mutable list, so callers may read or change it directly.
        /// </summary>
        public static List<ServiceHistoryRecord> ServiceHistory = new List<ServiceHistoryRecord>();

        public static void ClearHistory()
        {
            try
            {
                ServiceHistory.Clear();
            }
            catch (Exception)
            { }
        }

        public static event EventHandler<ServiceHistoryRecordEventArgs> ServiceRequestReported;

        public static void ReportServiceRequest(ServiceHistoryRecord record)
        {
            // Any exception, including one thrown by an event handler, is swallowed, so reporting
            // never propagates an error to the service call.
            try
            {
                FuelServiceLogger.Debug(string.Format(CultureInfo.InvariantCulture, "Received {0} response.  Elapsed Time - {1:0.0} seconds.  Data Length - {2}", record.ServiceId, record.ElapsedTime.TotalSeconds, record.Result.TransferSize));
                if (KeepHistory)
                {
                    ServiceHistory.Add(record);
                    // Removes only one entry per report: with a cap of 3, a fourth record drops
                    // the first. If the cap is lowered later, the list shrinks by at most one per
                    // report.
                    if (ServiceHistory.Count > EntriesToKeep)
                    {
                        ServiceHistory.RemoveAt(0);
                    }
                }
                // Raised whether or not history is kept; the sender is null.
                ServiceRequestReported?.Invoke(null, new ServiceHistoryRecordEventArgs(record));
            }
            catch (Exception)
            { }
        }
    }
}
