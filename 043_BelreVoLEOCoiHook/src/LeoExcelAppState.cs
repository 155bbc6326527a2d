using System.Collections.Generic;
using System.Runtime.InteropServices;
using BelreVo.Utilities.Office.Excel;
using Microsoft.Office.Interop.Excel;
using static BelreVo.Utilities.Office.Excel.WorkbookPropertyBase<System.Enum>;

namespace BelreVo.LEO.CoiHook
{
    /// <summary>
    /// LeoExcelApp's state: the refresh in progress (the =FDS ranges found and their dependents,
    /// the user's saved Excel state, the audit cells), the workbook's own settings and the
    /// settings read once per process.
    /// </summary>
    internal partial class LeoExcelApp
    {
        /// <summary>
        /// The cache sheet holds the cache's XML in comments of at most this many characters...
        /// </summary>
        private const int MaxCommentLen = 32000;

        /// <summary>
        /// ...down column A for this many cells, then down the next columns.
        /// </summary>
        private const int MaxRows = 1000;

        /// <summary>
        /// True inside an UnsafeExcel scope: HandleError then rethrows.
        /// </summary>
        private static bool _baseClassCanThrow;

        private static bool _shouldUseDirtyRangeCalculate;

        /// <summary>
        /// Formulas whose value changes on every calculation, and the =FDS formula each stands for.
        /// </summary>
        private static readonly Dictionary<string, string> VolatileCodes;

        /// <summary>
        /// The =FDS results are cached in the workbook's XML part (else on the cache sheet).
        /// </summary>
        public static bool IsXmlCacheEnabled { get; private set; }

        private static bool IsXmlCacheDiagnosticEnabled { get; set; }

        /// <summary>
        /// The =FDS ranges found in each sheet (by sheet index - 1) by the last search.
        /// </summary>
        private Range[] _fdsRanges;

        /// <summary>
        /// The ranges that =FDS formulas calculated, by sheet index - 1; null while not tracking.
        /// </summary>
        private Range[] _dependentRanges;

        private bool _tracking;

        /// <summary>
        /// The user's Excel state, saved while LEO works; null when none is saved.
        /// </summary>
        private ExcelStateSaver _savedState;

        private Constants.ActivationOptions _activationChoice;

        private readonly List<Range> _oldAuditCells;
        private readonly List<AuditData> _newAuditCells;

        private readonly DeletableWorkbookProperty<Constants.AutoResizeSetting> _autoResize;
        private readonly WorkbookProperty<Constants.SearchOrderSetting> _searchOrder;
        private readonly DeletableWorkbookProperty<Constants.FilterSaverSetting> _filterSaver;

        /// <summary>
        /// The user asked to cancel the work in progress.
        /// </summary>
        public bool CancelRequested { get; set; }

        /// <summary>
        /// The work is limited to the user's selection.
        /// </summary>
        public bool UserSelectionExists { get; set; }

        /// <summary>
        /// Deactivated formulas get a tool tip saying so.
        /// </summary>
        public bool AddDeactivationToolTips { get; set; }

        public List<Worksheet> WorksheetsWithFDSCodesFound { get; private set; }

        public int FDSCodesFound { get; private set; }

        public bool VolatileCodeDetected { get; private set; }

        public partial class UnsafeExcel
        {
            private readonly bool _previousState;
        }

        internal static partial class ErrorConverter
        {
            private static readonly Dictionary<ErrorWrapper, string> ErrStrings;
            private static readonly Dictionary<string, ErrorWrapper> ErrWrappers;
        }

        /// <summary>
        /// What the array conversion commands turn the =FDS arrays into.
        /// </summary>
        internal enum ArrayConversionType
        {
            DynamicArray,
            CSEArray
        }

        /// <summary>
        /// The cache operation whose metrics are logged.
        /// </summary>
        private enum CacheOperation
        {
            Read,
            Write
        }

        /// <summary>
        /// How long a cache operation took, how large the cache was, and its error if it failed;
        /// logged as JSON.
        /// </summary>
        private partial struct CacheMetrics
        {
            public long TimeInMs;
            public int Size;
            public string Error;
        }

        /// <summary>
        /// A cache read: its formula results by query key (null when there is no cache) and its
        /// metrics.
        /// </summary>
        private struct CacheResults
        {
            public Dictionary<string, object> CacheDict;
            public CacheMetrics Metrics;
        }
    }
}
