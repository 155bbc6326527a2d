/*
 * Holds an immutable, JSON-serialisable setting for how an exported chart gets its size: the
 * current chart size, a prompt at export time, or a fixed size. Only the three private fields are
 * serialised, because of opt-in member serialisation. Json.NET calls the marked constructor, and
 * that constructor puts the 640x480 pixel default in place of any null size, so deserialised and
 * hand-built values both end up with non-null sizes. With builds modified copies, and equality and
 * hashing cover all three fields.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core;
using Newtonsoft.Json;

namespace BelreVo.Platform.Application.ICS.General.Exporting
{
    [JsonObject(MemberSerialization.OptIn)]
    public sealed class ActiveChartSizeInfo : IEquatable<ActiveChartSizeInfo>
    {
        private const ActiveChartSizeMode DefaultMode = ActiveChartSizeMode.CurrentChartSize;

        [JsonProperty("Mode")]
        private readonly ActiveChartSizeMode _mode;

        [JsonProperty("ExplicitSize")]
        private readonly PhysicalSize _explicitSize;

        [JsonProperty("PromptSize")]
        private readonly PhysicalSize _promptSize;

        private static readonly PhysicalSize DefaultSize = new PhysicalSize(640, 480, LengthUnit.Pixels, true);

        public static ActiveChartSizeInfo Default
        {
            get
            {
                Contract.Ensures(Contract.Result<ActiveChartSizeInfo>() != null);
                // Both sizes start at the same 640x480 pixel value, so changing only Mode later
                // through With still yields a usable size.
                return new ActiveChartSizeInfo(DefaultMode, DefaultSize, DefaultSize);
            }
        }

        public ActiveChartSizeMode Mode { get { return _mode; } }
        public PhysicalSize ExplicitSize { get { Contract.Ensures(Contract.Result<PhysicalSize>() != null); return _explicitSize; } }
        public PhysicalSize PromptSize { get { Contract.Ensures(Contract.Result<PhysicalSize>() != null); return _promptSize; } }

        [JsonConstructor]
        public ActiveChartSizeInfo(ActiveChartSizeMode mode, PhysicalSize explicitSize, PhysicalSize promptSize)
        {
            _mode = mode;
            _explicitSize = explicitSize ?? DefaultSize;
            _promptSize = promptSize ?? DefaultSize;
        }

        public ActiveChartSizeInfo With(ActiveChartSizeMode? mode = null, PhysicalSize explicitSize = null, PhysicalSize promptSize = null)
        {
            // A null argument means keep the current value, so With() returns an equal copy and a
            // size can never be cleared through this method.
            return new ActiveChartSizeInfo(mode ?? Mode, explicitSize ?? ExplicitSize, promptSize ?? PromptSize);
        }

        public Boolean Equals(ActiveChartSizeInfo other)
        {
            if (other == null) return false;
            return Mode == other.Mode &&
                   ExplicitSize == other.ExplicitSize &&
                   PromptSize == other.PromptSize;
        }
        public override Boolean Equals(Object obj)
        {
            return Equals(obj as ActiveChartSizeInfo);
        }
        public override int GetHashCode()
        {
            unchecked
            {
                var hashCode = Mode.GetHashCode();
                // Each step multiplies the running hash by 17 and XORs in the next field's hash;
                // unchecked lets the multiplication wrap instead of throwing when arithmetic
                // checking is on.
                hashCode = (hashCode*17) ^ ExplicitSize.GetHashCode();
                hashCode = (hashCode*17) ^ PromptSize.GetHashCode();
                return hashCode;
            }
        }

        public override String ToString()
        {
            Contract.Ensures(Contract.Result<String>() != null);
            string rv;
            // The text includes only the size that matters for the current Mode; an enum value
            // outside the three handled cases produces the fallback text.
            if (Mode == ActiveChartSizeMode.CurrentChartSize)
                rv = "{Current Chart Size}";
            else if (Mode == ActiveChartSizeMode.PromptOnExportForSize)
                rv = "{Prompt for Size; Default=" + PromptSize + "}";
            else if (Mode == ActiveChartSizeMode.ExplicitSize)
                rv = "{Explicit Size; Value=" + ExplicitSize + "}";
            else
            {
                rv = "{Error}";
            }
            return rv;
        }
    }
}
