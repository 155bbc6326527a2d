using BelreVo.Interop.CoiDirector;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Outlook;
using BelreVo.Utilities.Office.PowerPoint;
using BelreVo.Utilities.Office.Word;
using System;
using System.Runtime.InteropServices;
using System.Threading;

namespace BelreVo.Utilities.Office
{
    public class OfficeAppInfo
    {
        public string Name { get; }
        public string Version { get; }
        public int VersionNumber { get; }
        public string MainWindowClassName { get; }

        public OfficeAppInfo(string name, string version, string mainWindowClassName)
        {
            Name = name;
            // Keeps only major.minor, for example "16.0.5300.1000" becomes "16.0". A string that
            // is null, empty or unparseable throws, so construction fails.
            Version = ExtractMajorMinorVersion(version);
            MainWindowClassName = mainWindowClassName;
            // Parsed from the already trimmed string, for example "16.0" gives 16.
            VersionNumber = ExtractMajorVersion(Version);
        }

        /// <summary>
        /// Extracts the Major version number from string
        /// </summary>
        /// <param name="version">version as string</param>
        /// <returns>Major version number</returns>
        public static int ExtractMajorVersion(string version)
        {
            return ParseToSystemVersion(version).Major;
        }

        /// <summary>
        /// Extracts the major-minor version number from string.
        /// Version strings like "15.0.1234.5678" will be truncated to only
        /// major and minor parts "15.0"
        /// </summary>
        /// <param name="version">version as string</param>
        /// <returns>major-minor version number</returns>
        private static string ExtractMajorMinorVersion(string version)
        {
            // ToString(2) needs major and minor, and TryParse guarantees both are present.
            return ParseToSystemVersion(version).ToString(2);
        }

        /// <summary>
        /// Converts a string to System.Version class.
        /// The passed in string can have up to 4 parts: major.minor.build.revision. Ex: 16.0.5300.1000
        /// Build and revision parts are optional. Also, at least the major and minor parts are required.
        /// </summary>
        /// <param name="version">Version to be parsed</param>
        /// <returns>version as a System.Version type object</returns>
        private static Version ParseToSystemVersion(string version)
        {
            if (version == null)
            {
                throw new ArgumentNullException("Unable to parse an null version string.");
            }

            if (version == String.Empty)
            {
                throw new ArgumentException("Unable to parse an empty version string.");
            }

            // System.Version.TryParse only works if the string has either one of the following formats: major.minor, major.minor.build, major.minor.build.revision
            Version systemVersion;
            // A single part such as "16" fails TryParse, so at least major.minor is required.
            if (!System.Version.TryParse(version, out systemVersion))
            {
                throw new FormatException("Unable to parse version string " + version + " to System Version type. Attempt to parse passed in string returned " + (systemVersion?.ToString() ?? "null") + ".");
            }
            return systemVersion;
        }

        public string ShortName
        {
            get
            {
                try
                {
                    string appname = Name;
                    if (appname.StartsWith("Microsoft "))
                    {
                        // Replace removes every occurrence, not only the prefix. For example,
                        // "Microsoft Word" becomes "Word".
                        appname = appname.Replace("Microsoft ", "");
                    }

                    return appname;
                }
                catch
                {
                    return "";
                }
            }
        }

        public string FriendlyAppVersion
        {
            get
            {
                try
                {
                    string version;
                    // Versions without a mapping print as the number, for example 16 gives "Word
                    // 16".
                    switch (VersionNumber)
                    {
                        case 11: version = "2003"; break;
                        case 12: version = "2007"; break;
                        case 14: version = "2010"; break;
                        default: version = VersionNumber.ToString(); break;
                    }
                    return ShortName + " " + version;    //build "Word 2007"
                }
                catch
                {
                    return "";
                }
            }
        }
    }

    public abstract class OfficeApplication
    {
        public object OfficeApp;
        /// <summary>
        /// The COM error a host returns when it is busy and rejects an automation call.
        /// </summary>
        protected const int VBA_E_IGNORE = unchecked((int)0x800ACCEE);
        protected const int DISP_E_OVERFLOW = unchecked((int)0x8002000A);
        protected int _busyCount = 0;

        /// <summary>
        /// The true default means errors are logged. Subclasses set it to false to stop base
        /// logging.
        /// </summary>
        protected bool ShouldSkipErrorHandling = true; // Set to false in Child classes if should be notifying errors otherwise that will lead to repetition in logs when logging errors

        #region Constructors
        protected OfficeApplication(object officeApp)
        {
            this.OfficeApp = officeApp;
            if (this.OfficeApp == null)
            {
                // A null host object is rejected at once, so members may assume OfficeApp is never
                // null.
                throw new NullReferenceException("Null app reference in OfficeApplication constructor.");
            }
        }

        public static T New<T>() where T : OfficeApplication
        {
            // T must have a public constructor that takes the host object.
            return (T)Activator.CreateInstance(typeof(T), GetMicrosoftApplication());

        }

        public static OfficeApplication New()
        {
            // The process name decides the wrapper. Any host other than these four throws.
            string app = System.Diagnostics.Process.GetCurrentProcess().ProcessName.ToLower();

            switch (app)
            {
                case "excel": return New<ExcelApplication>();
                case "powerpnt": return New<PowerPointApplication>();
                case "winword": return New<WordApplication>();
                case "outlook": return New<OutlookApplication>();
                default:
                    throw new ApplicationException("No OfficeApplication defined for process " + app);
            }
        }
        #endregion

        #region Abstract methods
        public abstract OfficeAppInfo GetOfficeAppInfo();
        public abstract bool AppIsValid();
        protected abstract void DummyOpCheckBusy();
        public abstract IntPtr Hwnd { get; }
        public abstract bool IsSingleDocumentInterface { get; }
        public abstract void Save();
        public abstract bool DisplayFullScreen { get; }
        #endregion Abstract methods

        #region Base Class Overrideable handlers
        [Logger.SkipInLogStack]
        protected virtual void HandleError(Exception ex = null, string error = null)
        {
            if (ShouldSkipErrorHandling)
            {
                if (error != null)
                { 
                   OfficeLogger.Error(error, ex);
                }
                else
                {
                    OfficeLogger.Error(ex);
                }
            }
        }

        protected virtual void CheckContext()
        {
            ConfirmMainThread();
        }
        #endregion
        
        public bool AppIsBusy
        {
            [System.Diagnostics.DebuggerStepThrough]
            get
            {
                // Throws ThreadStateException when called off an STA thread.
                CheckContext();
                var returnValue = false;
                try
                {
                    // A cheap host call. A busy host answers with VBA_E_IGNORE or
                    // AppIsBusyException.
                    DummyOpCheckBusy();
                }
                catch (COMException ex)
                {
                    // Other COM errors count as not busy and are only traced.
                    if (ex.ErrorCode == VBA_E_IGNORE)
                        returnValue = true;
                    Log.WriteToVisualStudio(String.Format("{1:000} BUSY BUSY BUSY {0:X}", ex.ErrorCode, ++_busyCount));
                }
                catch (AppIsBusyException)
                {
                    returnValue = true;
                }
                catch (Exception ex)
                {
                    HandleError(ex);
                }

                return returnValue;
            }
        }

        public bool IsMultiDocumentInterface
        {
            get
            {
                return !IsSingleDocumentInterface;
            }
        }
        public class AppIsBusyException : Exception
        {
            public AppIsBusyException()
            {

            }
        }

        #region Static methods
        public static object GetMicrosoftApplication()
        {
            object officeApp = null;
            // A ProgID that is not registered gives a null Type, and CreateInstance then throws.
            ICoiDirectorInternal coiDirector = (ICoiDirectorInternal)Microsoft.VisualBasic.Interaction.CreateObject(Constants.CoiDirectorName);
            if (coiDirector == null)
                throw new ApplicationException("Could not obtain CoiDirector instance");
            // The reference to context returned from CoiDirector should
            // also be released or you will get orphaned Excel/Word/PPT processes after your add-in closes
            CoiContext context = coiDirector.Context;
            officeApp = context.Application;
            // Both are released right away, and only the application object is kept.
            ReleaseComObject(context);
            ReleaseComObject(coiDirector);
            // A null result is logged and returned, not thrown, so callers that pass it to the
            // constructor get its NullReferenceException.
            if (officeApp == null)
                Log.Error("CoiDirector created outside of COM Addin init.  BelreVo Office functionality may not perform correctly.");
            return officeApp;
        }

        /// <summary>
        /// Releases an Office object's COM reference. An object that is no COM object (a managed
        /// Office object) holds none, so there is nothing to release.
        /// </summary>
        public static void ReleaseComObject(object comObject)
        {
            if (comObject != null && Marshal.IsComObject(comObject))
                Marshal.ReleaseComObject(comObject);
        }

        public static void ConfirmMainThread()
        {
            if (!IsThreadSta)
            {
                throw new ThreadStateException("Need to be executing on STA thread for this operation.");
            }
        }

        // Backing for unit testing
        internal static bool? TestIsThreadSta
        {
            get;
            set;
        }

        /// <summary>
        /// Returns true if the current thread is marked as STA thread
        /// </summary>
        /// <remarks>
        /// Indigo interactions are only supported on STA threads.
        /// ApartmentState can be set by applying the STAThreadAttribute and 
        /// calling SetApartmentState before the thread is started.
        /// <seealso cref="System.Threading.ApartmentState"/>
        /// </remarks>
        public static bool IsThreadSta
        {
            get
            {
                // The test override, when set, wins over the real apartment state.
                return TestIsThreadSta ?? Thread.CurrentThread.GetApartmentState() == ApartmentState.STA;
            }
        }
	
        protected static string CurrentThreadInfo()
        {
            Thread me = Thread.CurrentThread;
            return string.Format("ID: {0}, Apt: {1}, Culture: {2}", me.ManagedThreadId, 
                                                                    me.GetApartmentState(), 
                                                                    me.CurrentCulture.Name);
        }

        public static string JulianToDateStr(double julianDate)
        {
            // Converts a serial day count into an "MM/dd/yyyy" string with two-digit month and day
            // and a four-digit year.
            julianDate += 62D;
            int day, month, year, y1 = (int)((julianDate - 122.1D) / 365.25D);
            long l1 = (long)(365.25D * y1);
            int i2 = (int)((julianDate - l1) / 30.600100000000001D);
            day = (int)(julianDate - l1 - (int)(i2 * 30.600100000000001D));
            y1 = y1 + 1900;
            // i2 past 13 means the date falls in the following calendar year.
            if (i2 <= 13)
            {
                month = (i2 - 1);
                year = y1;
            }
            else
            {
                month = (i2 - 13);
                year = (y1 + 1);
            }
            return String.Format("{0:00}/{1:00}/{2:0000}", month, day, year);
        }
        #endregion
    }
}
