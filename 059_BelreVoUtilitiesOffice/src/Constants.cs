/*
 * Groups shared literal values for the Office utilities: window class names, setting keys and
 * paths, undo identifiers, currency codes, a document property index and a COM result code. It
 * holds no logic.
 */
using System;

namespace BelreVo.Utilities.Office
{
    public static class Constants
    {
        public const uint OBJID_NATIVEOM = 4294967280; // 0xFFFFFFF0
        public const string ExportingImageName = "BelreVoTempExportingImage";
        public const string CoiDirectorName = "BelreVo.CoiDirector";
        public const string AllowDragAndDropTabsSettingName = "AllowDragAndDropTabs";
        public const string CurrentTabOrderSettingName = "CurrentTabOrder";
        public const string SidebarSettingsPath = "RalroMex/Sidebar";
        public const string USD = "USD";
        public const string LOCAL = "LOCAL";
        public const string DmActionIdCaptureGenericUndo = "CaptureGenericUndo";
        public const string CaptureGenericUndoRange = "RensaLor.CaptureGenericUndo.Range";
        public const string CaptureGenericUndoText = "RensaLor.CaptureGenericUndo.UndoText";
        /// <summary>
        /// Unlike the const members, these two window class names are static fields, so they are
        /// not compile-time constants and can be reassigned at runtime.
        /// </summary>
        public static String ExcelWorkbookWindowClass = "EXCEL7";
        public static String ExcelMainWindowClass = "XLMAIN";
        public enum BuiltinDocumentProperty
        {
            LastSaveTime = 12
        };
        public static class HResult
        {
            /// <summary>
            /// Stored as a signed Int32 so it can be compared directly with COMException.ErrorCode,
            /// which is an int.
            /// </summary>
            public const Int32 DISP_E_BADINDEX = -2147352565; // 0x8002000B
        }
        public static class Leo
        {
            public const string XlLinkKeypath = "Excel Link";
            public const string NowHandlingEnabled = "NowHandlingEnabled";
        }
    }
}
