/*
 * Describes one report formula as serialized with Newtonsoft.Json: its kind, formula text,
 * statistics method, label, format and relative and history settings. The JsonIgnore members serve
 * display: tooltip and the clear button depend on a defined type, and originalLabel keeps the
 * generated label so an edit can be detected.
 */
using Newtonsoft.Json;
using System;

using BelreVo.QRLib.Service;

namespace BelreVo.QRLib.Data
{
    internal class Formula
    {
        public static string defaultLabel { get; set; }

        public enum eFormulatype { eUndefined = 0, eLocal = 1, eFql = 2, eScreening = 3, eHardCoded = -1 };
        public eFormulatype type { get; set; }

        public string formula { get; set; }
        public eStatsMethod statsmethod { get; set; }

        public string label { get; set; } // Formula description

        public string format { get; set; }

        public string relativeTo { get; set; }

        public string relativetype { get; set; }

        public string histoaccessor { get; set; }

        [JsonIgnore]
        public string tooltip => type != eFormulatype.eUndefined ? label : null;

        [JsonIgnore]
        public bool ShowClearButton => type != eFormulatype.eUndefined;

        [JsonIgnore]
        public bool EditLabelEnabled => true;

        [JsonIgnore]
        public string originalLabel;



        /// <summary>
        /// True only once originalLabel is set and label differs from it; label must be non-null
        /// for the comparison.
        /// </summary>
        [JsonIgnore]
        public bool IsCustomLabel => originalLabel != null && !label.Equals(originalLabel);
    }
}
