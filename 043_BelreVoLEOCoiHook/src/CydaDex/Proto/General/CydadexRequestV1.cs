using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;

namespace Cydadex.Proto.General
{
    /// <summary>
    /// Holder for the reflection information of the request message file.
    /// </summary>
    public static class CydadexRequestV1Reflection
    {
        private static pbr::FileDescriptor descriptor;

        /// <summary>
        /// File descriptor for the request message file.
        /// </summary>
        public static pbr::FileDescriptor Descriptor
        {
            get { return descriptor; }
        }

        static CydadexRequestV1Reflection()
        {
            byte[] descriptorData = global::System.Convert.FromBase64String(
                string.Concat(
                    "ChlmZHN0YWJsZV9yZXF1ZXN0X3YxLnByb3RvEhZmZHN0YWJsZS5wcm90by5n",
                    "ZW5lcmFsIroCCgpQYXJhbWV0ZXJzEkAKB29wdGlvbnMYASADKAsyLy5mZHN0",
                    "YWJsZS5wcm90by5nZW5lcmFsLlBhcmFtZXRlcnMuT3B0aW9uc0VudHJ5EgwK",
                    "BGRhdGUYAiABKAkSEAoIY2FsZW5kYXIYAyABKAkSEQoJZnJlcXVlbmN5GAQg",
                    "ASgJEhAKCGN1cnJlbmN5GAUgASgJEkYKDXJlcG9ydF9mb3JtYXQYBiABKA4y",
                    "Ly5mZHN0YWJsZS5wcm90by5nZW5lcmFsLlBhcmFtZXRlcnMuUmVwb3J0Rm9y",
                    "bWF0Gi4KDE9wdGlvbnNFbnRyeRILCgNrZXkYASABKAkSDQoFdmFsdWUYAiAB",
                    "KAk6AjgBIi0KDFJlcG9ydEZvcm1hdBIMCghSZXN0YXRlZBAAEg8KC05vblJl",
                    "c3RhdGVkEAEi9gEKEEdsb2JhbFBhcmFtZXRlcnMSMwoHZ2VuZXJhbBgBIAEo",
                    "CzIiLmZkc3RhYmxlLnByb3RvLmdlbmVyYWwuUGFyYW1ldGVycxJOCg5kYXRl",
                    "X2FsaWdubWVudBgCIAEoDjI2LmZkc3RhYmxlLnByb3RvLmdlbmVyYWwuR2xv",
                    "YmFsUGFyYW1ldGVycy5EYXRlQWxpZ25tZW50EhEKCWxhYmVsc19vbhgDIAEo",
                    "CBIVCg1pbl9hdWRpdF9tb2RlGAQgASgIIjMKDURhdGVBbGlnbm1lbnQSEQoN",
                    "RnVsbHlSZXBvcnRlZBAAEg8KC1ByZWxpbWluYXJ5EAEidwoOSXRlbVBhcmFt",
                    "ZXRlcnMSDQoFaW5kZXgYASABKA0SEQoJZGlyZWN0aW9uGAIgASgNEjMKB2dl",
                    "bmVyYWwYAyABKAsyIi5mZHN0YWJsZS5wcm90by5nZW5lcmFsLlBhcmFtZXRl",
                    "cnMSDgoGcGVyaW9kGAQgASgJIj8KDURpbWVuc2lvblNwZWMSDgoGdmFsdWVz",
                    "GAEgAygJEgsKA3NldBgCIAEoCRIRCglkaXJlY3Rpb24YAyABKA0iqwIKEUZk",
                    "c1RhYmxlUmVxdWVzdFYxEiAKGGZkc3RhYmxlX3JlcXVlc3RfdmVyc2lvbhgB",
                    "IAEoCRJDChFnbG9iYWxfcGFyYW1ldGVycxgCIAEoCzIoLmZkc3RhYmxlLnBy",
                    "b3RvLmdlbmVyYWwuR2xvYmFsUGFyYW1ldGVycxIyCgNpZHMYAyABKAsyJS5m",
                    "ZHN0YWJsZS5wcm90by5nZW5lcmFsLkRpbWVuc2lvblNwZWMSNQoGZmllbGRz",
                    "GAQgASgLMiUuZmRzdGFibGUucHJvdG8uZ2VuZXJhbC5EaW1lbnNpb25TcGVj",
                    "EkQKFGRpbWVuc2lvbl9wYXJhbWV0ZXJzGAUgAygLMiYuZmRzdGFibGUucHJv",
                    "dG8uZ2VuZXJhbC5JdGVtUGFyYW1ldGVyc0I0WjJnaXRodWIuZmFjdHNldC5j",
                    "b20vRmFjdFNldC9mZHN0YWJsZS1zZXJ2aWNlO21vZGVsc2IGcHJvdG8z"));
            // The descriptor has no imports, and the name arrays must follow each message's field
            // order. The order of this list must match the MessageTypes indexes used by the
            // Descriptor properties.
            descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
                new pbr::FileDescriptor[] { },
                new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
                    new pbr::GeneratedClrTypeInfo(typeof(Parameters), Parameters.Parser, new[] { "Options", "Date", "Calendar", "Frequency", "Currency", "ReportFormat" }, null, new[] { typeof(Parameters.Types.ReportFormat) }, null, new pbr::GeneratedClrTypeInfo[] { null }),
                    new pbr::GeneratedClrTypeInfo(typeof(GlobalParameters), GlobalParameters.Parser, new[] { "General", "DateAlignment", "LabelsOn", "InAuditMode" }, null, new[] { typeof(GlobalParameters.Types.DateAlignment) }, null, null),
                    new pbr::GeneratedClrTypeInfo(typeof(ItemParameters), ItemParameters.Parser, new[] { "Index", "Direction", "General", "Period" }, null, null, null, null),
                    new pbr::GeneratedClrTypeInfo(typeof(DimensionSpec), DimensionSpec.Parser, new[] { "Values", "Set", "Direction" }, null, null, null, null),
                    new pbr::GeneratedClrTypeInfo(typeof(CydaDexRequestV1), CydaDexRequestV1.Parser, new[] { "CydadexRequestVersion", "GlobalParameters", "Ids", "Fields", "DimensionParameters" }, null, null, null, null)
                }));
        }
    }

    /// <summary>
    /// General request parameters.
    /// </summary>
    public sealed class Parameters : pb::IMessage<Parameters>, pb::IMessage, global::System.IEquatable<Parameters>, pb::IDeepCloneable<Parameters>
    {
        /// <summary>
        /// The factory creates a new instance for every parse, so parsed messages never share the
        /// options map.
        /// </summary>
        private static readonly pb::MessageParser<Parameters> _parser = new pb::MessageParser<Parameters>(() => new Parameters());

        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pb::MessageParser<Parameters> Parser
        {
            get { return _parser; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pbr::MessageDescriptor Descriptor
        {
            // Index 0 relies on Parameters being the first message declared in the file.
            get { return CydadexRequestV1Reflection.Descriptor.MessageTypes[0]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        pbr::MessageDescriptor pb::IMessage.Descriptor
        {
            get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Parameters()
        {
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Parameters(Parameters other) : this()
        {
            // The map is cloned, not shared, so changing options on a copy leaves the source
            // unchanged. The other fields are immutable strings or an enum value.
            options_ = other.options_.Clone();
            date_ = other.date_;
            calendar_ = other.calendar_;
            frequency_ = other.frequency_;
            currency_ = other.currency_;
            reportFormat_ = other.reportFormat_;
            _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Parameters Clone()
        {
            return new Parameters(this);
        }

        /// <summary>Field number for the "options" field.</summary>
        public const int OptionsFieldNumber = 1;
        /// <summary>
        /// Tag 10 is the map field, field 1 and length-delimited. Inside each entry, tag 10 is the
        /// key and tag 18 is the value. Both default to an empty string.
        /// </summary>
        private static readonly pbc::MapField<string, string>.Codec _map_options_codec
            = new pbc::MapField<string, string>.Codec(pb::FieldCodec.ForString(10, ""), pb::FieldCodec.ForString(18, ""), 10);
        /// <summary>
        /// The map is readonly and never null, so callers change its contents instead of replacing
        /// it. Equals, GetHashCode and size calculation all rely on it always existing.
        /// </summary>
        private readonly pbc::MapField<string, string> options_ = new pbc::MapField<string, string>();

        [global::System.Diagnostics.DebuggerNonUserCode]
        public pbc::MapField<string, string> Options
        {
            get { return options_; }
        }

        /// <summary>Field number for the "date" field.</summary>
        public const int DateFieldNumber = 2;
        private string date_ = "";

        [global::System.Diagnostics.DebuggerNonUserCode]
        public string Date
        {
            get { return date_; }
            // Null is rejected because serialization and hashing read Date.Length directly. An
            // empty string means unset. The same rule applies to Calendar, Frequency and Currency.
            set { date_ = pb::ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        /// <summary>Field number for the "calendar" field.</summary>
        public const int CalendarFieldNumber = 3;
        private string calendar_ = "";

        [global::System.Diagnostics.DebuggerNonUserCode]
        public string Calendar
        {
            get { return calendar_; }
            set { calendar_ = pb::ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        /// <summary>Field number for the "frequency" field.</summary>
        public const int FrequencyFieldNumber = 4;
        private string frequency_ = "";

        [global::System.Diagnostics.DebuggerNonUserCode]
        public string Frequency
        {
            get { return frequency_; }
            set { frequency_ = pb::ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        /// <summary>Field number for the "currency" field.</summary>
        public const int CurrencyFieldNumber = 5;
        private string currency_ = "";

        [global::System.Diagnostics.DebuggerNonUserCode]
        public string Currency
        {
            get { return currency_; }
            set { currency_ = pb::ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        /// <summary>Field number for the "report_format" field.</summary>
        public const int ReportFormatFieldNumber = 6;
        /// <summary>
        /// Restated is the zero value. It is the default, is never written to the wire, and cannot
        /// be told apart from "not set".
        /// </summary>
        private Types.ReportFormat reportFormat_ = Types.ReportFormat.Restated;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Types.ReportFormat ReportFormat
        {
            get { return reportFormat_; }
            set { reportFormat_ = value; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override bool Equals(object other)
        {
            return Equals(other as Parameters);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public bool Equals(Parameters other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }
            if (ReferenceEquals(other, this))
            {
                return true;
            }
            // Map equality compares entries, so two maps with the same pairs are equal whatever
            // order they were inserted in.
            if (!Options.Equals(other.Options)) return false;
            if (Date != other.Date) return false;
            if (Calendar != other.Calendar) return false;
            if (Frequency != other.Frequency) return false;
            if (Currency != other.Currency) return false;
            if (ReportFormat != other.ReportFormat) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override int GetHashCode()
        {
            int hash = 1;
            hash ^= Options.GetHashCode();
            if (Date.Length != 0) hash ^= Date.GetHashCode();
            if (Calendar.Length != 0) hash ^= Calendar.GetHashCode();
            if (Frequency.Length != 0) hash ^= Frequency.GetHashCode();
            if (Currency.Length != 0) hash ^= Currency.GetHashCode();
            // The default enum value is skipped so that default instances hash alike, keeping the
            // hash consistent with Equals.
            if (ReportFormat != Types.ReportFormat.Restated) hash ^= ReportFormat.GetHashCode();
            if (_unknownFields != null)
            {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override string ToString()
        {
            return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void WriteTo(pb::CodedOutputStream output)
        {
            // The map writes itself, one length-delimited entry per pair. An empty map writes
            // nothing.
            options_.WriteTo(output, _map_options_codec);
            if (Date.Length != 0)
            {
                // Tags 18, 26, 34 and 42 are fields 2 to 5 with wire type 2. Fields are written in
                // field-number order.
                output.WriteRawTag(18);
                output.WriteString(Date);
            }
            if (Calendar.Length != 0)
            {
                output.WriteRawTag(26);
                output.WriteString(Calendar);
            }
            if (Frequency.Length != 0)
            {
                output.WriteRawTag(34);
                output.WriteString(Frequency);
            }
            if (Currency.Length != 0)
            {
                output.WriteRawTag(42);
                output.WriteString(Currency);
            }
            if (ReportFormat != Types.ReportFormat.Restated)
            {
                // Tag 48 is field 6 as a varint. Only NonRestated, or any other non-zero value,
                // gets written.
                output.WriteRawTag(48);
                output.WriteEnum((int)ReportFormat);
            }
            if (_unknownFields != null)
            {
                _unknownFields.WriteTo(output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public int CalculateSize()
        {
            int size = 0;
            // Each size step must mirror the matching branch in WriteTo; a mismatch corrupts the
            // length prefixes of messages that contain this one.
            size += options_.CalculateSize(_map_options_codec);
            if (Date.Length != 0)
            {
                size += 1 + pb::CodedOutputStream.ComputeStringSize(Date);
            }
            if (Calendar.Length != 0)
            {
                size += 1 + pb::CodedOutputStream.ComputeStringSize(Calendar);
            }
            if (Frequency.Length != 0)
            {
                size += 1 + pb::CodedOutputStream.ComputeStringSize(Frequency);
            }
            if (Currency.Length != 0)
            {
                size += 1 + pb::CodedOutputStream.ComputeStringSize(Currency);
            }
            if (ReportFormat != Types.ReportFormat.Restated)
            {
                size += 1 + pb::CodedOutputStream.ComputeEnumSize((int)ReportFormat);
            }
            if (_unknownFields != null)
            {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(Parameters other)
        {
            if (other == null)
            {
                return;
            }
            // Map merging adds the source entries to this map. Whether a duplicate key replaces
            // the existing value or throws depends on MapField.Add, so check its behaviour before
            // relying on merges with overlapping keys.
            options_.Add(other.options_);
            if (other.Date.Length != 0)
            {
                Date = other.Date;
            }
            if (other.Calendar.Length != 0)
            {
                Calendar = other.Calendar;
            }
            if (other.Frequency.Length != 0)
            {
                Frequency = other.Frequency;
            }
            if (other.Currency.Length != 0)
            {
                Currency = other.Currency;
            }
            // Merging cannot reset the format back to Restated, because the zero value is treated
            // as "not set".
            if (other.ReportFormat != Types.ReportFormat.Restated)
            {
                ReportFormat = other.ReportFormat;
            }
            _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(pb::CodedInputStream input)
        {
            uint tag;
            while ((tag = input.ReadTag()) != 0)
            {
                switch (tag)
                {
                    default:
                        _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                        break;
                    case 10:
                        // Each tag 10 occurrence carries one map entry, so a map arrives as many
                        // repeated tags.
                        options_.AddEntriesFrom(input, _map_options_codec);
                        break;
                    case 18:
                        Date = input.ReadString();
                        break;
                    case 26:
                        Calendar = input.ReadString();
                        break;
                    case 34:
                        Frequency = input.ReadString();
                        break;
                    case 42:
                        Currency = input.ReadString();
                        break;
                    case 48:
                        // The cast does not check range, so an enum number unknown to this code is
                        // kept as its raw integer value.
                        ReportFormat = (Types.ReportFormat)input.ReadEnum();
                        break;
                }
            }
        }

        /// <summary>
        /// Container for nested types declared in the Parameters message type.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        public static class Types
        {
            /// <summary>
            /// Values must match the numbers in the descriptor. Zero must stay the default member.
            /// </summary>
            public enum ReportFormat
            {
                [pbr::OriginalName("Restated")] Restated = 0,
                [pbr::OriginalName("NonRestated")] NonRestated = 1,
            }
        }
    }

    /// <summary>
    /// Parameters that apply to the whole request.
    /// </summary>
    public sealed class GlobalParameters : pb::IMessage<GlobalParameters>, pb::IMessage, global::System.IEquatable<GlobalParameters>, pb::IDeepCloneable<GlobalParameters>
    {
        private static readonly pb::MessageParser<GlobalParameters> _parser = new pb::MessageParser<GlobalParameters>(() => new GlobalParameters());

        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pb::MessageParser<GlobalParameters> Parser
        {
            get { return _parser; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pbr::MessageDescriptor Descriptor
        {
            // Index 1 relies on GlobalParameters being the second message declared in the file.
            get { return CydadexRequestV1Reflection.Descriptor.MessageTypes[1]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        pbr::MessageDescriptor pb::IMessage.Descriptor
        {
            get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public GlobalParameters()
        {
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public GlobalParameters(GlobalParameters other) : this()
        {
            // The nested message is deep-cloned, and null stays null, so a copy never shares a
            // Parameters instance with its source.
            general_ = other.general_ != null ? other.general_.Clone() : null;
            dateAlignment_ = other.dateAlignment_;
            labelsOn_ = other.labelsOn_;
            inAuditMode_ = other.inAuditMode_;
            _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public GlobalParameters Clone()
        {
            return new GlobalParameters(this);
        }

        /// <summary>Field number for the "general" field.</summary>
        public const int GeneralFieldNumber = 1;
        /// <summary>
        /// Unlike the scalar fields this can be null, and null means absent. An empty Parameters
        /// instance is still written as a present, zero-length field.
        /// </summary>
        private Parameters general_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Parameters General
        {
            get { return general_; }
            set { general_ = value; }
        }

        /// <summary>Field number for the "date_alignment" field.</summary>
        public const int DateAlignmentFieldNumber = 2;
        private Types.DateAlignment dateAlignment_ = Types.DateAlignment.FullyReported;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Types.DateAlignment DateAlignment
        {
            get { return dateAlignment_; }
            set { dateAlignment_ = value; }
        }

        /// <summary>Field number for the "labels_on" field.</summary>
        public const int LabelsOnFieldNumber = 3;
        private bool labelsOn_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public bool LabelsOn
        {
            get { return labelsOn_; }
            set { labelsOn_ = value; }
        }

        /// <summary>Field number for the "in_audit_mode" field.</summary>
        public const int InAuditModeFieldNumber = 4;
        private bool inAuditMode_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public bool InAuditMode
        {
            get { return inAuditMode_; }
            set { inAuditMode_ = value; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override bool Equals(object other)
        {
            return Equals(other as GlobalParameters);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public bool Equals(GlobalParameters other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }
            if (ReferenceEquals(other, this))
            {
                return true;
            }
            // The static Equals handles nulls, so two absent General values compare equal.
            if (!Equals(General, other.General)) return false;
            if (DateAlignment != other.DateAlignment) return false;
            if (LabelsOn != other.LabelsOn) return false;
            if (InAuditMode != other.InAuditMode) return false;
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override int GetHashCode()
        {
            int hash = 1;
            if (general_ != null) hash ^= General.GetHashCode();
            if (DateAlignment != Types.DateAlignment.FullyReported) hash ^= DateAlignment.GetHashCode();
            if (LabelsOn != false) hash ^= LabelsOn.GetHashCode();
            if (InAuditMode != false) hash ^= InAuditMode.GetHashCode();
            if (_unknownFields != null)
            {
                hash ^= _unknownFields.GetHashCode();
            }
            return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override string ToString()
        {
            return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void WriteTo(pb::CodedOutputStream output)
        {
            if (general_ != null)
            {
                // Tag 10 is field 1, length-delimited. WriteMessage adds a length prefix before
                // the nested bytes.
                output.WriteRawTag(10);
                output.WriteMessage(General);
            }
            if (DateAlignment != Types.DateAlignment.FullyReported)
            {
                // Tags 16, 24 and 32 are fields 2 to 4 as varints. False and FullyReported are
                // defaults and are skipped.
                output.WriteRawTag(16);
                output.WriteEnum((int)DateAlignment);
            }
            if (LabelsOn != false)
            {
                output.WriteRawTag(24);
                output.WriteBool(LabelsOn);
            }
            if (InAuditMode != false)
            {
                output.WriteRawTag(32);
                output.WriteBool(InAuditMode);
            }
            if (_unknownFields != null)
            {
                _unknownFields.WriteTo(output);
            }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public int CalculateSize()
        {
            int size = 0;
            if (general_ != null)
            {
                size += 1 + pb::CodedOutputStream.ComputeMessageSize(General);
            }
            if (DateAlignment != Types.DateAlignment.FullyReported)
            {
                size += 1 + pb::CodedOutputStream.ComputeEnumSize((int)DateAlignment);
            }
            if (LabelsOn != false)
            {
                // One tag byte plus one byte for the encoded bool.
                size += 1 + 1;
            }
            if (InAuditMode != false)
            {
                size += 1 + 1;
            }
            if (_unknownFields != null)
            {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(GlobalParameters other)
        {
            if (other == null)
            {
                return;
            }
            if (other.general_ != null)
            {
                // Nested messages merge field by field instead of being replaced, so existing
                // General values survive unless the source sets them.
                if (general_ == null)
                {
                    General = new Parameters();
                }
                General.MergeFrom(other.General);
            }
            if (other.DateAlignment != Types.DateAlignment.FullyReported)
            {
                DateAlignment = other.DateAlignment;
            }
            if (other.LabelsOn != false)
            {
                LabelsOn = other.LabelsOn;
            }
            if (other.InAuditMode != false)
            {
                InAuditMode = other.InAuditMode;
            }
            _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(pb::CodedInputStream input)
        {
            uint tag;
            while ((tag = input.ReadTag()) != 0)
            {
                switch (tag)
                {
                    default:
                        _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                        break;
                    case 10:
                        // A repeated General field on the wire merges into the same instance
                        // instead of replacing it, as protobuf requires for embedded messages.
                        if (general_ == null)
                        {
                            General = new Parameters();
                        }
                        input.ReadMessage(General);
                        break;
                    case 16:
                        // An out-of-range number is stored as-is by the cast and is not rejected.
                        DateAlignment = (Types.DateAlignment)input.ReadEnum();
                        break;
                    case 24:
                        LabelsOn = input.ReadBool();
                        break;
                    case 32:
                        InAuditMode = input.ReadBool();
                        break;
                }
            }
        }

        /// <summary>
        /// Container for nested types declared in the GlobalParameters message type.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCode]
        public static class Types
        {
            /// <summary>
            /// Values must match the descriptor. FullyReported, the zero value, is the default and
            /// is never written.
            /// </summary>
            public enum DateAlignment
            {
                [pbr::OriginalName("FullyReported")] FullyReported = 0,
                [pbr::OriginalName("Preliminary")] Preliminary = 1,
            }
        }
    }

    // The messages below are generated by protoc from this file's descriptor (above).

  public sealed partial class ItemParameters : pb::IMessage<ItemParameters>
  #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      , pb::IBufferMessage
  #endif
  {
    private static readonly pb::MessageParser<ItemParameters> _parser = new pb::MessageParser<ItemParameters>(() => new ItemParameters());
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<ItemParameters> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      get { return global::Cydadex.Proto.General.CydadexRequestV1Reflection.Descriptor.MessageTypes[2]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ItemParameters() {
      OnConstruction();
    }

    partial void OnConstruction();

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ItemParameters(ItemParameters other) : this() {
      index_ = other.index_;
      direction_ = other.direction_;
      general_ = other.general_ != null ? other.general_.Clone() : null;
      period_ = other.period_;
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public ItemParameters Clone() {
      return new ItemParameters(this);
    }

    /// <summary>Field number for the "index" field.</summary>
    public const int IndexFieldNumber = 1;
    private uint index_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public uint Index {
      get { return index_; }
      set {
        index_ = value;
      }
    }

    /// <summary>Field number for the "direction" field.</summary>
    public const int DirectionFieldNumber = 2;
    private uint direction_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public uint Direction {
      get { return direction_; }
      set {
        direction_ = value;
      }
    }

    /// <summary>Field number for the "general" field.</summary>
    public const int GeneralFieldNumber = 3;
    private global::Cydadex.Proto.General.Parameters general_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Cydadex.Proto.General.Parameters General {
      get { return general_; }
      set {
        general_ = value;
      }
    }

    /// <summary>Field number for the "period" field.</summary>
    public const int PeriodFieldNumber = 4;
    private string period_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Period {
      get { return period_; }
      set {
        period_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as ItemParameters);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(ItemParameters other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (Index != other.Index) return false;
      if (Direction != other.Direction) return false;
      if (!object.Equals(General, other.General)) return false;
      if (Period != other.Period) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (Index != 0) hash ^= Index.GetHashCode();
      if (Direction != 0) hash ^= Direction.GetHashCode();
      if (general_ != null) hash ^= General.GetHashCode();
      if (Period.Length != 0) hash ^= Period.GetHashCode();
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      output.WriteRawMessage(this);
    #else
      if (Index != 0) {
        output.WriteRawTag(8);
        output.WriteUInt32(Index);
      }
      if (Direction != 0) {
        output.WriteRawTag(16);
        output.WriteUInt32(Direction);
      }
      if (general_ != null) {
        output.WriteRawTag(26);
        output.WriteMessage(General);
      }
      if (Period.Length != 0) {
        output.WriteRawTag(34);
        output.WriteString(Period);
      }
      if (_unknownFields != null) {
        _unknownFields.WriteTo(output);
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      if (Index != 0) {
        output.WriteRawTag(8);
        output.WriteUInt32(Index);
      }
      if (Direction != 0) {
        output.WriteRawTag(16);
        output.WriteUInt32(Direction);
      }
      if (general_ != null) {
        output.WriteRawTag(26);
        output.WriteMessage(General);
      }
      if (Period.Length != 0) {
        output.WriteRawTag(34);
        output.WriteString(Period);
      }
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }
    #endif

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (Index != 0) {
        size += 1 + pb::CodedOutputStream.ComputeUInt32Size(Index);
      }
      if (Direction != 0) {
        size += 1 + pb::CodedOutputStream.ComputeUInt32Size(Direction);
      }
      if (general_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(General);
      }
      if (Period.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Period);
      }
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(ItemParameters other) {
      if (other == null) {
        return;
      }
      if (other.Index != 0) {
        Index = other.Index;
      }
      if (other.Direction != 0) {
        Direction = other.Direction;
      }
      if (other.general_ != null) {
        if (general_ == null) {
          General = new global::Cydadex.Proto.General.Parameters();
        }
        General.MergeFrom(other.General);
      }
      if (other.Period.Length != 0) {
        Period = other.Period;
      }
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      input.ReadRawMessage(this);
    #else
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
            break;
          case 8: {
            Index = input.ReadUInt32();
            break;
          }
          case 16: {
            Direction = input.ReadUInt32();
            break;
          }
          case 26: {
            if (general_ == null) {
              General = new global::Cydadex.Proto.General.Parameters();
            }
            input.ReadMessage(General);
            break;
          }
          case 34: {
            Period = input.ReadString();
            break;
          }
        }
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          case 8: {
            Index = input.ReadUInt32();
            break;
          }
          case 16: {
            Direction = input.ReadUInt32();
            break;
          }
          case 26: {
            if (general_ == null) {
              General = new global::Cydadex.Proto.General.Parameters();
            }
            input.ReadMessage(General);
            break;
          }
          case 34: {
            Period = input.ReadString();
            break;
          }
        }
      }
    }
    #endif

  }

  public sealed partial class DimensionSpec : pb::IMessage<DimensionSpec>
  #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      , pb::IBufferMessage
  #endif
  {
    private static readonly pb::MessageParser<DimensionSpec> _parser = new pb::MessageParser<DimensionSpec>(() => new DimensionSpec());
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<DimensionSpec> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      get { return global::Cydadex.Proto.General.CydadexRequestV1Reflection.Descriptor.MessageTypes[3]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public DimensionSpec() {
      OnConstruction();
    }

    partial void OnConstruction();

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public DimensionSpec(DimensionSpec other) : this() {
      values_ = other.values_.Clone();
      set_ = other.set_;
      direction_ = other.direction_;
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public DimensionSpec Clone() {
      return new DimensionSpec(this);
    }

    /// <summary>Field number for the "values" field.</summary>
    public const int ValuesFieldNumber = 1;
    private static readonly pb::FieldCodec<string> _repeated_values_codec
        = pb::FieldCodec.ForString(10);
    private readonly pbc::RepeatedField<string> values_ = new pbc::RepeatedField<string>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<string> Values {
      get { return values_; }
    }

    /// <summary>Field number for the "set" field.</summary>
    public const int SetFieldNumber = 2;
    private string set_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string Set {
      get { return set_; }
      set {
        set_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "direction" field.</summary>
    public const int DirectionFieldNumber = 3;
    private uint direction_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public uint Direction {
      get { return direction_; }
      set {
        direction_ = value;
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as DimensionSpec);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(DimensionSpec other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if(!values_.Equals(other.values_)) return false;
      if (Set != other.Set) return false;
      if (Direction != other.Direction) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      hash ^= values_.GetHashCode();
      if (Set.Length != 0) hash ^= Set.GetHashCode();
      if (Direction != 0) hash ^= Direction.GetHashCode();
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      output.WriteRawMessage(this);
    #else
      values_.WriteTo(output, _repeated_values_codec);
      if (Set.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(Set);
      }
      if (Direction != 0) {
        output.WriteRawTag(24);
        output.WriteUInt32(Direction);
      }
      if (_unknownFields != null) {
        _unknownFields.WriteTo(output);
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      values_.WriteTo(ref output, _repeated_values_codec);
      if (Set.Length != 0) {
        output.WriteRawTag(18);
        output.WriteString(Set);
      }
      if (Direction != 0) {
        output.WriteRawTag(24);
        output.WriteUInt32(Direction);
      }
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }
    #endif

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      size += values_.CalculateSize(_repeated_values_codec);
      if (Set.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Set);
      }
      if (Direction != 0) {
        size += 1 + pb::CodedOutputStream.ComputeUInt32Size(Direction);
      }
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(DimensionSpec other) {
      if (other == null) {
        return;
      }
      values_.Add(other.values_);
      if (other.Set.Length != 0) {
        Set = other.Set;
      }
      if (other.Direction != 0) {
        Direction = other.Direction;
      }
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      input.ReadRawMessage(this);
    #else
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
            break;
          case 10: {
            values_.AddEntriesFrom(input, _repeated_values_codec);
            break;
          }
          case 18: {
            Set = input.ReadString();
            break;
          }
          case 24: {
            Direction = input.ReadUInt32();
            break;
          }
        }
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          case 10: {
            values_.AddEntriesFrom(ref input, _repeated_values_codec);
            break;
          }
          case 18: {
            Set = input.ReadString();
            break;
          }
          case 24: {
            Direction = input.ReadUInt32();
            break;
          }
        }
      }
    }
    #endif

  }

  public sealed partial class CydaDexRequestV1 : pb::IMessage<CydaDexRequestV1>
  #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      , pb::IBufferMessage
  #endif
  {
    private static readonly pb::MessageParser<CydaDexRequestV1> _parser = new pb::MessageParser<CydaDexRequestV1>(() => new CydaDexRequestV1());
    private pb::UnknownFieldSet _unknownFields;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pb::MessageParser<CydaDexRequestV1> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public static pbr::MessageDescriptor Descriptor {
      get { return global::Cydadex.Proto.General.CydadexRequestV1Reflection.Descriptor.MessageTypes[4]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public CydaDexRequestV1() {
      OnConstruction();
    }

    partial void OnConstruction();

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public CydaDexRequestV1(CydaDexRequestV1 other) : this() {
      cydadexRequestVersion_ = other.cydadexRequestVersion_;
      globalParameters_ = other.globalParameters_ != null ? other.globalParameters_.Clone() : null;
      ids_ = other.ids_ != null ? other.ids_.Clone() : null;
      fields_ = other.fields_ != null ? other.fields_.Clone() : null;
      dimensionParameters_ = other.dimensionParameters_.Clone();
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public CydaDexRequestV1 Clone() {
      return new CydaDexRequestV1(this);
    }

    /// <summary>Field number for the "fdstable_request_version" field.</summary>
    public const int CydadexRequestVersionFieldNumber = 1;
    private string cydadexRequestVersion_ = "";
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public string CydadexRequestVersion {
      get { return cydadexRequestVersion_; }
      set {
        cydadexRequestVersion_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "global_parameters" field.</summary>
    public const int GlobalParametersFieldNumber = 2;
    private global::Cydadex.Proto.General.GlobalParameters globalParameters_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Cydadex.Proto.General.GlobalParameters GlobalParameters {
      get { return globalParameters_; }
      set {
        globalParameters_ = value;
      }
    }

    /// <summary>Field number for the "ids" field.</summary>
    public const int IdsFieldNumber = 3;
    private global::Cydadex.Proto.General.DimensionSpec ids_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Cydadex.Proto.General.DimensionSpec Ids {
      get { return ids_; }
      set {
        ids_ = value;
      }
    }

    /// <summary>Field number for the "fields" field.</summary>
    public const int FieldsFieldNumber = 4;
    private global::Cydadex.Proto.General.DimensionSpec fields_;
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public global::Cydadex.Proto.General.DimensionSpec Fields {
      get { return fields_; }
      set {
        fields_ = value;
      }
    }

    /// <summary>Field number for the "dimension_parameters" field.</summary>
    public const int DimensionParametersFieldNumber = 5;
    private static readonly pb::FieldCodec<global::Cydadex.Proto.General.ItemParameters> _repeated_dimensionParameters_codec
        = pb::FieldCodec.ForMessage(42, global::Cydadex.Proto.General.ItemParameters.Parser);
    private readonly pbc::RepeatedField<global::Cydadex.Proto.General.ItemParameters> dimensionParameters_ = new pbc::RepeatedField<global::Cydadex.Proto.General.ItemParameters>();
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public pbc::RepeatedField<global::Cydadex.Proto.General.ItemParameters> DimensionParameters {
      get { return dimensionParameters_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override bool Equals(object other) {
      return Equals(other as CydaDexRequestV1);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public bool Equals(CydaDexRequestV1 other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      if (CydadexRequestVersion != other.CydadexRequestVersion) return false;
      if (!object.Equals(GlobalParameters, other.GlobalParameters)) return false;
      if (!object.Equals(Ids, other.Ids)) return false;
      if (!object.Equals(Fields, other.Fields)) return false;
      if(!dimensionParameters_.Equals(other.dimensionParameters_)) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override int GetHashCode() {
      int hash = 1;
      if (CydadexRequestVersion.Length != 0) hash ^= CydadexRequestVersion.GetHashCode();
      if (globalParameters_ != null) hash ^= GlobalParameters.GetHashCode();
      if (ids_ != null) hash ^= Ids.GetHashCode();
      if (fields_ != null) hash ^= Fields.GetHashCode();
      hash ^= dimensionParameters_.GetHashCode();
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public override string ToString() {
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void WriteTo(pb::CodedOutputStream output) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      output.WriteRawMessage(this);
    #else
      if (CydadexRequestVersion.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(CydadexRequestVersion);
      }
      if (globalParameters_ != null) {
        output.WriteRawTag(18);
        output.WriteMessage(GlobalParameters);
      }
      if (ids_ != null) {
        output.WriteRawTag(26);
        output.WriteMessage(Ids);
      }
      if (fields_ != null) {
        output.WriteRawTag(34);
        output.WriteMessage(Fields);
      }
      dimensionParameters_.WriteTo(output, _repeated_dimensionParameters_codec);
      if (_unknownFields != null) {
        _unknownFields.WriteTo(output);
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalWriteTo(ref pb::WriteContext output) {
      if (CydadexRequestVersion.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(CydadexRequestVersion);
      }
      if (globalParameters_ != null) {
        output.WriteRawTag(18);
        output.WriteMessage(GlobalParameters);
      }
      if (ids_ != null) {
        output.WriteRawTag(26);
        output.WriteMessage(Ids);
      }
      if (fields_ != null) {
        output.WriteRawTag(34);
        output.WriteMessage(Fields);
      }
      dimensionParameters_.WriteTo(ref output, _repeated_dimensionParameters_codec);
      if (_unknownFields != null) {
        _unknownFields.WriteTo(ref output);
      }
    }
    #endif

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public int CalculateSize() {
      int size = 0;
      if (CydadexRequestVersion.Length != 0) {
        size += 1 + pb::CodedOutputStream.ComputeStringSize(CydadexRequestVersion);
      }
      if (globalParameters_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(GlobalParameters);
      }
      if (ids_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(Ids);
      }
      if (fields_ != null) {
        size += 1 + pb::CodedOutputStream.ComputeMessageSize(Fields);
      }
      size += dimensionParameters_.CalculateSize(_repeated_dimensionParameters_codec);
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(CydaDexRequestV1 other) {
      if (other == null) {
        return;
      }
      if (other.CydadexRequestVersion.Length != 0) {
        CydadexRequestVersion = other.CydadexRequestVersion;
      }
      if (other.globalParameters_ != null) {
        if (globalParameters_ == null) {
          GlobalParameters = new global::Cydadex.Proto.General.GlobalParameters();
        }
        GlobalParameters.MergeFrom(other.GlobalParameters);
      }
      if (other.ids_ != null) {
        if (ids_ == null) {
          Ids = new global::Cydadex.Proto.General.DimensionSpec();
        }
        Ids.MergeFrom(other.Ids);
      }
      if (other.fields_ != null) {
        if (fields_ == null) {
          Fields = new global::Cydadex.Proto.General.DimensionSpec();
        }
        Fields.MergeFrom(other.Fields);
      }
      dimensionParameters_.Add(other.dimensionParameters_);
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    public void MergeFrom(pb::CodedInputStream input) {
    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
      input.ReadRawMessage(this);
    #else
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
            break;
          case 10: {
            CydadexRequestVersion = input.ReadString();
            break;
          }
          case 18: {
            if (globalParameters_ == null) {
              GlobalParameters = new global::Cydadex.Proto.General.GlobalParameters();
            }
            input.ReadMessage(GlobalParameters);
            break;
          }
          case 26: {
            if (ids_ == null) {
              Ids = new global::Cydadex.Proto.General.DimensionSpec();
            }
            input.ReadMessage(Ids);
            break;
          }
          case 34: {
            if (fields_ == null) {
              Fields = new global::Cydadex.Proto.General.DimensionSpec();
            }
            input.ReadMessage(Fields);
            break;
          }
          case 42: {
            dimensionParameters_.AddEntriesFrom(input, _repeated_dimensionParameters_codec);
            break;
          }
        }
      }
    #endif
    }

    #if !GOOGLE_PROTOBUF_REFSTRUCT_COMPATIBILITY_MODE
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute]
    void pb::IBufferMessage.InternalMergeFrom(ref pb::ParseContext input) {
      uint tag;
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, ref input);
            break;
          case 10: {
            CydadexRequestVersion = input.ReadString();
            break;
          }
          case 18: {
            if (globalParameters_ == null) {
              GlobalParameters = new global::Cydadex.Proto.General.GlobalParameters();
            }
            input.ReadMessage(GlobalParameters);
            break;
          }
          case 26: {
            if (ids_ == null) {
              Ids = new global::Cydadex.Proto.General.DimensionSpec();
            }
            input.ReadMessage(Ids);
            break;
          }
          case 34: {
            if (fields_ == null) {
              Fields = new global::Cydadex.Proto.General.DimensionSpec();
            }
            input.ReadMessage(Fields);
            break;
          }
          case 42: {
            dimensionParameters_.AddEntriesFrom(ref input, _repeated_dimensionParameters_codec);
            break;
          }
        }
      }
    }
    #endif

  }
}
