/*
 * Holds an immutable, JSON-serialisable setting that chooses whether a chart export uses the
 * current styleset or one at an explicit file path. Json.NET reads and writes just the two private
 * fields. With, equality and hashing all work on both fields, and ToString gives a short
 * description suitable for display or logging.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.IO;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Exporting
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class ActiveChartStylesetInfo : IEquatable<ActiveChartStylesetInfo>
    {
        [JsonProperty("Mode")]
        private readonly ActiveChartStylesetMode _mode;

        [JsonProperty("ExplicitStylesetPath")]
        private readonly FilePathInfo _explicitStylesetPath;

        public ActiveChartStylesetMode Mode { get { return _mode; } }
        public FilePathInfo ExplicitStylesetPath { get { return _explicitStylesetPath; } }

        /// <summary>
        /// The path is stored even when Mode is Current, so two values that differ only in an
        /// unused path are not equal.
        /// </summary>
        public ActiveChartStylesetInfo(ActiveChartStylesetMode mode, FilePathInfo explicitStylesetPath)
        {
            _mode = mode;
            _explicitStylesetPath = explicitStylesetPath;
        }

        /// <summary>
        /// The nullable parameter shows FilePathInfo is a value type; passing null for either
        /// argument keeps the current value.
        /// </summary>
        public ActiveChartStylesetInfo With(ActiveChartStylesetMode? mode = null, FilePathInfo? explicitStylesetPath = null)
        {
            return new ActiveChartStylesetInfo(mode ?? Mode, explicitStylesetPath ?? ExplicitStylesetPath);
        }

        public Boolean Equals(ActiveChartStylesetInfo other)
        {
            return other != null && other.Mode == Mode && other.ExplicitStylesetPath == ExplicitStylesetPath;
        }
        public override Boolean Equals(Object obj)
        {
            return Equals(obj as ActiveChartStylesetInfo);
        }
        public override int GetHashCode()
        {
            unchecked
            {
                // Mode's hash is multiplied by 17 before the XOR, so the two field hashes do not
                // simply cancel or mix in the same bit positions.
                return (Mode.GetHashCode() * 17) ^ ExplicitStylesetPath.GetHashCode();
            }
        }

        public override String ToString()
        {
            Contract.Ensures(Contract.Result<String>() != null);
            string rv;
            if (Mode == ActiveChartStylesetMode.Current)
                rv = "{Current Stylset}";
            else if (Mode == ActiveChartStylesetMode.Explicit)
                rv = "{Explicit Styleset; Path=" + ExplicitStylesetPath + "}";
            else
            {
                rv = "{Error}";
            }
            return rv;
        }
    }
}
