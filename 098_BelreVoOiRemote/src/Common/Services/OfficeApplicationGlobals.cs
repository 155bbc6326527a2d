/*
 * Keeps one process-wide record of the Office application the add-in runs in, together with its
 * kind, version and build. Instance creates the object on first access. The interface members are
 * explicit implementations that forward to internal properties with private setters. Only the
 * first non-null application passed to InitializeOfficeApplicationGlobals is kept. PowerPoint,
 * Excel and Word are recognised by their interop types.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.OiRemote.Common.Interfaces;
using BelreVo.OiRemote.HostContext.Enums;

namespace BelreVo.OiRemote.Common.Services
{
    public class OfficeApplicationGlobals : IOfficeApplicationGlobals
    {
        private static OfficeApplicationGlobals _instance = null;

        public static OfficeApplicationGlobals Instance => _instance ?? (_instance = new OfficeApplicationGlobals());

        internal object OfficeApp { get; private set; } = null;

        [ExcludeFromCodeCoverage]
        object IOfficeApplicationGlobals.OfficeApp => OfficeApp;

        internal string OfficeVersion { get; private set; }

        [ExcludeFromCodeCoverage]
        string IOfficeApplicationGlobals.OfficeVersion => OfficeVersion;

        internal string OfficeBuild { get; private set; }

        [ExcludeFromCodeCoverage]
        string IOfficeApplicationGlobals.OfficeBuild => OfficeBuild;

        internal HostContextAppType? HostContextAppType { get; private set; }

        [ExcludeFromCodeCoverage]
        HostContextAppType? IOfficeApplicationGlobals.HostContextAppType => HostContextAppType;

        public void InitializeOfficeApplicationGlobals(object officeApplication)
        {
            // A null argument leaves OfficeApp null, so a later call can still initialize. After
            // any non-null call, every later call returns here.
            if (OfficeApp != null)
            {
                return; // Don't reinitialize the globals
            }

            OfficeApp = officeApplication;

            // The checks run in the order PowerPoint, Excel, Word. Any other object is still
            // stored as OfficeApp, but HostContextAppType, version and build stay null.
            if (officeApplication is Microsoft.Office.Interop.PowerPoint.Application pptApp)
            {
                HostContextAppType = BelreVo.OiRemote.HostContext.Enums.HostContextAppType.Presentation;
                OfficeVersion = pptApp.Version;
                OfficeBuild = pptApp.Build;
            }
            else if (officeApplication is Microsoft.Office.Interop.Excel.Application excelApp)
            {
                HostContextAppType = BelreVo.OiRemote.HostContext.Enums.HostContextAppType.Spreadsheet;
                OfficeVersion = excelApp.Version;
                // Excel's Build is numeric, unlike the string Build of PowerPoint and Word, so it
                // is converted with ToString.
                OfficeBuild = excelApp.Build.ToString();
            }
            else if (officeApplication is Microsoft.Office.Interop.Word.Application wordApp)
            {
                HostContextAppType = BelreVo.OiRemote.HostContext.Enums.HostContextAppType.Document;
                OfficeVersion = wordApp.Version;
                OfficeBuild = wordApp.Build;
            }
        }
    }
}
