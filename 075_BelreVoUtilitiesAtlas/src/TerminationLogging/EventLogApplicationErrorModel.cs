using System;
using System.Diagnostics.Eventing.Reader;

namespace BelreVo.Utilities.Atlas.TerminationLogging
{
    /// <summary>
    /// Model class with a populated with a Windows Application Event Log entry, free of ambiguity translating properties to array indexes.
    /// </summary>
    public class EventLogApplicationErrorModel
    {
        /// <summary>
        /// Constructor from an event log record.
        /// </summary>
        /// <param name="record">The event record for a 'Application Error' Event ID 1000</param>
        public EventLogApplicationErrorModel(EventRecord record)
        {
            // Indexes follow the property order of the Application Error event 1000 payload. A
            // record with fewer than 13 properties throws ArgumentOutOfRangeException, and a null
            // property value throws NullReferenceException.
            ApplicationName = record.Properties[0].Value.ToString();
            ApplicationVersion = record.Properties[1].Value.ToString();
            ApplicationTimestamp = record.Properties[2].Value.ToString();
            ModuleName = record.Properties[3].Value.ToString();
            ModuleVersion = record.Properties[4].Value.ToString();
            ModuleTimestamp = record.Properties[5].Value.ToString();
            ExceptionCode = record.Properties[6].Value.ToString();
            Offset = record.Properties[7].Value.ToString();
            // The only field converted to a number. The others stay as the log's own text.
            ProcessID = ParseProcessId(record.Properties[8].Value);
            ApplicationStartTime = record.Properties[9].Value.ToString();
            ApplicationPath = record.Properties[10].Value.ToString();
            ModulePath = record.Properties[11].Value.ToString();
            ReportID = record.Properties[12].Value.ToString();
            // TimeCreated is nullable. If it is missing, .Value throws InvalidOperationException.
            LogTimestamp = record.TimeCreated.Value.ToUniversalTime();
        }

        /// <summary>
        /// In Windows 11 event logs return the Process ID as a string hexadecimal, while prior Windows versions returned an integer and the conversion is needed
        /// </summary>
        /// <param name="processIdValue">The object wit hte value to convert</param>
        /// <returns>The integer representation of the process ID</returns>
        private static int ParseProcessId(object processIdValue)
        {
            // Any string is read as hexadecimal, so "1a2c" becomes 6700 and a decimal string like
            // "1234" becomes 4660. A value that is not valid hex throws FormatException.
            if (processIdValue is string s)
            { return Convert.ToInt32(s.Trim(), 16); }
            // The non-string path converts numeric types directly. A null value gives 0.
            return Convert.ToInt32(processIdValue);
        }

        /// <summary>
        /// The name of the application.
        /// </summary>
        public readonly string ApplicationName;
        /// <summary>
        /// The version of the application
        /// </summary>
        public readonly string ApplicationVersion;
        /// <summary>
        /// The timestamp of when the application was compiled
        /// </summary>
        public readonly string ApplicationTimestamp;
        /// <summary>
        /// The name of the module where the application crashed
        /// </summary>
        public readonly string ModuleName;
        /// <summary>
        /// The version of the module where the application crashed
        /// </summary>
        public readonly string ModuleVersion;
        /// <summary>
        /// The timestamp of when the module was compiled where the application crashed
        /// </summary>
        public readonly string ModuleTimestamp;
        /// <summary>
        /// The code of the exception that lead to the crash
        /// </summary>
        public readonly string ExceptionCode;
        /// <summary>
        /// Offset
        /// </summary>
        public readonly string Offset;
        /// <summary>
        /// The process ID number for the process that crashed.
        /// </summary>
        public readonly int ProcessID;
        /// <summary>
        /// The start time for the event reported
        /// </summary>
        public readonly string ApplicationStartTime;
        /// <summary>
        /// The path to the application folder and executable
        /// </summary>
        public readonly string ApplicationPath;
        /// <summary>
        /// The path to the .net module or DLL that caused the crash
        /// </summary>
        public readonly string ModulePath;
        /// <summary>
        /// The ID that uniquely identifies the crash report with Microsoft
        /// </summary>
        public readonly string ReportID;
        /// <summary>
        /// The timestamp for when the event was created on the system, translated from local to UTC time zone
        /// </summary>
        public readonly DateTime LogTimestamp;

        /// <summary>
        /// Alternate constructor with all the fields detailed
        /// </summary>
        /// <param name="applicationName" />
        /// <param name="applicationVersion" />
        /// <param name="applicationTimestamp" />
        /// <param name="moduleName" />
        /// <param name="moduleVersion" />
        /// <param name="moduleTimestamp" />
        /// <param name="exceptionCode" />
        /// <param name="offset" />
        /// <param name="processID" />
        /// <param name="applicationStartTime" />
        /// <param name="applicationPath" />
        /// <param name="modulePath" />
        /// <param name="reportID" />
        /// <param name="logTimestamp" />
        public EventLogApplicationErrorModel(string applicationName, string applicationVersion, string applicationTimestamp, string moduleName, string moduleVersion, string moduleTimestamp, string exceptionCode, string offset, int processID, string applicationStartTime, string applicationPath, string modulePath, string reportID, DateTime logTimestamp)
        {
            // Values are stored without validation or conversion, so LogTimestamp is not forced to
            // UTC the way the record constructor does it.
            ApplicationName = applicationName;
            ApplicationVersion = applicationVersion;
            ApplicationTimestamp = applicationTimestamp;
            ModuleName = moduleName;
            ModuleVersion = moduleVersion;
            ModuleTimestamp = moduleTimestamp;
            ExceptionCode = exceptionCode;
            Offset = offset;
            ProcessID = processID;
            ApplicationStartTime = applicationStartTime;
            ApplicationPath = applicationPath;
            ModulePath = modulePath;
            ReportID = reportID;
            LogTimestamp = logTimestamp;
        }
    }
}
