using System;
using EvtaTra.Utilities;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.Excel;
using Logger = EvtaTra.Utilities.Logger;

namespace DMUtilities
{
    public static class Globals
    {
        private static OfficeApplication _officeApplication = null;

        public static OfficeApplication OfficeApplication
        {
            get
            {
                // Reading before the value is set logs a warning and gives null rather than
                // throwing.
                if (_officeApplication == null)
                {
                    Logger.LogWarning("Attempt to read Globals.OfficeApplication before it has been set.");
                }

                return _officeApplication;
            }
            set
            {
                _officeApplication = value;
            }
        }

        public static bool IsExcelApplicationAvailable()
        {
            return ExcelApplication != null;
        }

        /// <summary>
        /// This is null both when nothing has been set and when the application is not a
        /// spreadsheet host.
        /// </summary>
        public static ExcelApplication ExcelApplication => OfficeApplication as ExcelApplication;

        /// <summary>
        /// Obtains the username of the current Excel user when running in Excel.
        /// Otherwise returns the Windows username of the current user.
        ///
        /// NOTE: Rather than using Environment.UserName, we should use this method,
        /// since projects that run in Excel, like DMAddin, need the DRW user, not the service account.
        /// </summary>
        public static string CurrentEnvironmentUserName
        {
            get
            {
                try
                {
                    // An empty host username falls back to the Windows account name.
                    var username = "";
                    if (ExcelApplication != null)
                    {
                        username = ExcelApplication.CurrentUserName;
                    }

                    if (string.IsNullOrEmpty(username))
                    {
                        username = Environment.UserName;
                    }
                    return username;
                }
                catch (Exception ex)
                {
                    Logger.LogError(ex);
                    // On failure an empty string is returned, not null.
                    return "";
                }
            }
        }

        public static void StartOnlineAssistant(string module, string topic)
        {
            OnlineAssistantHelper.LaunchOnlineAssistant(module, topic);
        }

        public static bool IsStandalone()
        {
            return StandaloneUtilities.IsStandaloneOfficeUser();
        }
    }
}
