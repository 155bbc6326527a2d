/*
 * Defines an error message with an unsigned code and a text message, along with the reflection
 * holder that builds its file descriptor from embedded bytes when the holder is first used.
 * Error.Descriptor reads entry 0 of that descriptor's message types, and Parser creates a fresh
 * Error for each parse and fills it through MergeFrom(CodedInputStream). WriteTo and CalculateSize
 * follow the same branches: a zero code and an empty message are skipped, and any preserved
 * unknown fields are written after the known ones. Merging copies only non-default values, so a
 * merge can never reset a field to its default.
 */
using pb = global::Google.Protobuf;
using pbr = global::Google.Protobuf.Reflection;

namespace Cydadex.Proto.General
{
    /// <summary>
    /// Holder for the reflection information of the error message file.
    /// </summary>
    public static class CydadexErrorV1Reflection
    {
        /// <summary>
        /// Set only by the static constructor, which runs before the first access to Descriptor, so
        /// the getter never sees it unassigned.
        /// </summary>
        private static pbr::FileDescriptor descriptor;

        /// <summary>
        /// File descriptor for the error message file.
        /// </summary>
        public static pbr::FileDescriptor Descriptor
        {
            get { return descriptor; }
        }

        static CydadexErrorV1Reflection()
        {
            byte[] descriptorData = global::System.Convert.FromBase64String(
                string.Concat(
                    "ChdmZHN0YWJsZV9lcnJvcl92MS5wcm90bxIWZmRzdGFibGUucHJvdG8uZ2Vu",
                    "ZXJhbCImCgVFcnJvchIMCgRjb2RlGAEgASgNEg8KB21lc3NhZ2UYAiABKAlC",
                    "NFoyZ2l0aHViLmZhY3RzZXQuY29tL0ZhY3RTZXQvZmRzdGFibGUtc2Vydmlj",
                    "ZTttb2RlbHNiBnByb3RvMw=="));
            // The file has no dependency descriptors, and the name array must list the CLR
            // property names in field order. Error's position in this list becomes index 0 of
            // MessageTypes.
            descriptor = pbr::FileDescriptor.FromGeneratedCode(descriptorData,
                new pbr::FileDescriptor[] { },
                new pbr::GeneratedClrTypeInfo(null, null, new pbr::GeneratedClrTypeInfo[] {
                    new pbr::GeneratedClrTypeInfo(typeof(Error), Error.Parser, new[] { "Code", "Message" }, null, null, null, null)
                }));
        }
    }

    /// <summary>
    /// An error returned by the service.
    /// </summary>
    public sealed class Error : pb::IMessage<Error>, pb::IMessage, global::System.IEquatable<Error>, pb::IDeepCloneable<Error>
    {
        /// <summary>
        /// The factory returns a new instance for every parse, so parsed messages never share
        /// state.
        /// </summary>
        private static readonly pb::MessageParser<Error> _parser = new pb::MessageParser<Error>(() => new Error());

        /// <summary>
        /// Stays null until an unknown tag is read or merged in, which is why every use checks for
        /// null first.
        /// </summary>
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pb::MessageParser<Error> Parser
        {
            get { return _parser; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public static pbr::MessageDescriptor Descriptor
        {
            get { return CydadexErrorV1Reflection.Descriptor.MessageTypes[0]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        pbr::MessageDescriptor pb::IMessage.Descriptor
        {
            get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Error()
        {
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Error(Error other) : this()
        {
            code_ = other.code_;
            message_ = other.message_;
            _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public Error Clone()
        {
            return new Error(this);
        }

        /// <summary>Field number for the "code" field.</summary>
        public const int CodeFieldNumber = 1;
        /// <summary>
        /// Zero is the default. It is treated as "not set" and is never written.
        /// </summary>
        private uint code_;

        [global::System.Diagnostics.DebuggerNonUserCode]
        public uint Code
        {
            get { return code_; }
            set { code_ = value; }
        }

        /// <summary>Field number for the "message" field.</summary>
        public const int MessageFieldNumber = 2;
        private string message_ = "";

        [global::System.Diagnostics.DebuggerNonUserCode]
        public string Message
        {
            get { return message_; }
            // Null is rejected because hashing and serialization read Message.Length directly. An
            // empty string means unset.
            set { message_ = pb::ProtoPreconditions.CheckNotNull(value, "value"); }
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override bool Equals(object other)
        {
            return Equals(other as Error);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public bool Equals(Error other)
        {
            if (ReferenceEquals(other, null))
            {
                return false;
            }
            if (ReferenceEquals(other, this))
            {
                return true;
            }
            if (Code != other.Code) return false;
            if (Message != other.Message) return false;
            // The static Equals handles nulls, so two messages without unknown fields still
            // compare equal.
            return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public override int GetHashCode()
        {
            int hash = 1;
            // Default values are skipped, so a fresh instance always hashes to 1, which keeps the
            // hash consistent with Equals.
            if (Code != 0) hash ^= Code.GetHashCode();
            if (Message.Length != 0) hash ^= Message.GetHashCode();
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
            if (Code != 0)
            {
                // Tag 8 is field 1 with wire type 0 (varint): (1 << 3) | 0 = 8.
                output.WriteRawTag(8);
                output.WriteUInt32(Code);
            }
            if (Message.Length != 0)
            {
                // Tag 18 is field 2 with wire type 2 (length-delimited): (2 << 3) | 2 = 18.
                output.WriteRawTag(18);
                output.WriteString(Message);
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
            if (Code != 0)
            {
                // One tag byte plus the varint length. For example, Code 300 needs two varint
                // bytes, so this adds 3.
                size += 1 + pb::CodedOutputStream.ComputeUInt32Size(Code);
            }
            if (Message.Length != 0)
            {
                // ComputeStringSize includes the length prefix. For example, "abc" gives 1 + 3 =
                // 4, plus the tag byte for 5 in total.
                size += 1 + pb::CodedOutputStream.ComputeStringSize(Message);
            }
            if (_unknownFields != null)
            {
                size += _unknownFields.CalculateSize();
            }
            return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(Error other)
        {
            if (other == null)
            {
                return;
            }
            // A zero source code cannot overwrite an existing non-zero code.
            if (other.Code != 0)
            {
                Code = other.Code;
            }
            if (other.Message.Length != 0)
            {
                Message = other.Message;
            }
            _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCode]
        public void MergeFrom(pb::CodedInputStream input)
        {
            uint tag;
            // ReadTag returns 0 at the end of the input, which ends the loop.
            while ((tag = input.ReadTag()) != 0)
            {
                switch (tag)
                {
                    default:
                        // Unrecognised tags are kept rather than dropped, so writing the message
                        // again reproduces them.
                        _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                        break;
                    case 8:
                        Code = input.ReadUInt32();
                        break;
                    case 18:
                        // If the field appears more than once, the last occurrence wins.
                        Message = input.ReadString();
                        break;
                }
            }
        }
    }
}
