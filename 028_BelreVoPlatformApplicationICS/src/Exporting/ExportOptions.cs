/*
 * Holds the settings for one export: an output format that starts as PDF and an output file path
 * that starts empty. Because serialization is opt-in, only these two properties are written to
 * JSON. Two instances are equal when both values match, and the hash is built from the same two
 * values.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.General.Utilities;
using BelreVo.Platform.Application.ICS.Service;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.Exporting
{
    [JsonObject( MemberSerialization.OptIn )]
    [Serializable]
    public class ExportOptions : IEquatable<ExportOptions>
    {
        #region Attributes
        [JsonProperty("OutputFormat")]
        public ExportFormatType OutputFormat
        {
            get { return _outputFormat; }
            set { _outputFormat = value; }
        }

        [JsonProperty("OutputFilePath")]
        public string OutputFilePath
        {
            get { return _outputFilePath; }
            set { _outputFilePath = value; }
        }
        private ExportFormatType _outputFormat = ExportFormatType.PDF;
        private string _outputFilePath = string.Empty;
        #endregion

        #region Object Model

        public override bool Equals(object other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            // Requires the exact same runtime type, so a derived instance never equals a base one
            // even when the values match.
            if (other.GetType() != GetType()) return false;
            return Equals((ExportOptions)other);
        }

        public bool Equals(ExportOptions other)
        {
            if (other == null) return false;
            if (ReferenceEquals(this, other)) return true;
            // string.Equals here is ordinal and case-sensitive, so paths that differ only in
            // letter case are unequal.
            return _outputFormat == other._outputFormat
                && string.Equals(_outputFilePath, other._outputFilePath);
        }
        /// <summary>
        /// The hash is computed from the same values that Equals compares, so equal instances hash
        /// alike.
        /// </summary>
        public override int GetHashCode()
        {
            unchecked
            {
                return (_outputFormat.GetHashCode() * 397)
                    ^ (_outputFilePath != null ? _outputFilePath.GetHashCode() : 0);
            }
        }
        #endregion
    }
}
