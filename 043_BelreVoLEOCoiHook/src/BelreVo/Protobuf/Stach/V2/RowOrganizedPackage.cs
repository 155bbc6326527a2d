/*
 * Holds protobuf message classes for a package of string-keyed tables. Each Table carries an
 * optional column definition, an optional header definition and TableData made of ordered rows
 * plus string-keyed metadata maps. Every class runs the same cycle. Its static Parser makes an
 * empty instance, and MergeFrom(CodedInputStream) fills it tag by tag. WriteTo emits fields in
 * field-number order, skipping default scalars and null sub-messages, and CalculateSize must count
 * exactly the bytes WriteTo writes. Tags that no case handles are kept in _unknownFields and
 * written back after the known fields.
 */
#pragma warning disable 1591, 0612, 3021
#region Designer generated code

using pb = global::Google.Protobuf;
using pbc = global::Google.Protobuf.Collections;
using pbr = global::Google.Protobuf.Reflection;
using scg = global::System.Collections.Generic;
namespace BelreVo.Protobuf.Stach.V2 {

  /// <summary>
  /// This message provides a way to represent table as rows with values mapped to columns names.
  /// The package contains multiple tables identified by string identifiers.
  /// </summary>
  [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
  public sealed class RowOrganizedPackage : pb::IMessage<RowOrganizedPackage>
  {
    /// <summary>
    /// The factory lambda gives every parse a fresh, empty package, which the parser then fills
    /// through MergeFrom(CodedInputStream). The single static parser is shared by all callers.
    /// </summary>
    private static readonly pb::MessageParser<RowOrganizedPackage> _parser = new pb::MessageParser<RowOrganizedPackage>(() => new RowOrganizedPackage());
    /// <summary>
    /// Stays null until MergeFrom meets a tag that no case handles. WriteTo, CalculateSize and
    /// GetHashCode each test for null before use, so a package with no unrecognised data carries no
    /// extra cost.
    /// </summary>
    private pb::UnknownFieldSet _unknownFields;

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public static pb::MessageParser<RowOrganizedPackage> Parser { get { return _parser; } }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public static pbr::MessageDescriptor Descriptor {
      // Ties this class to the first message type in the reflection descriptor. Each nested class
      // finds its own descriptor through a NestedTypes index of this one, so these indexes must
      // keep matching the descriptor's order or classes get paired with the wrong message types.
      get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedReflection.Descriptor.MessageTypes[0]; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    pbr::MessageDescriptor pb::IMessage.Descriptor {
      get { return Descriptor; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public RowOrganizedPackage() {
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public RowOrganizedPackage(RowOrganizedPackage other) : this() {
      // tables_ is readonly but may be reassigned here because this is a constructor. The empty
      // map from the field initializer is replaced by a clone of the other package's map, so the
      // copy and the original never share one map instance.
      version_ = other.version_;
      tables_ = other.tables_.Clone();
      _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public RowOrganizedPackage Clone() {
      // Delegates to the copy constructor, so adding or removing a table in the clone's Tables
      // leaves the original's Tables unchanged.
      return new RowOrganizedPackage(this);
    }

    /// <summary>Field number for the "version" field.</summary>
    public const int VersionFieldNumber = 1;
    private string version_ = "";
    /// <summary>
    /// The version of the specification the package belongs to. Format - Major.Minor
    /// Providing the version we will know what to expect under the "table_metadata"
    /// and "column_metadata" names.
    /// 
    /// Example "v1.0" where v1 means the table was cre
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public string Version {
      get { return version_; }
      set {
        // CheckNotNull throws ArgumentNullException for null, so version_ never holds null. An
        // absent version is therefore the empty string, which is what lets WriteTo, CalculateSize
        // and GetHashCode read Version.Length with no null test.
        version_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
      }
    }

    /// <summary>Field number for the "tables" field.</summary>
    public const int TablesFieldNumber = 2;
    /// <summary>
    /// Each map entry is written as its own length-delimited record under outer tag 18 (field 2,
    /// wire type 2). Inside that record the key sits at tag 10 and the Table at tag 18. A package
    /// holding two tables therefore writes two tag-18 records, one per key.
    /// </summary>
    private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table>.Codec _map_tables_codec
        = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table.Parser), 18);
    /// <summary>
    /// The field is readonly and the Tables getter hands out this very instance, so callers add and
    /// remove tables by mutating it in place rather than by assigning a new map.
    /// </summary>
    private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table> tables_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table>();
    /// <summary>
    /// When creating a new package, the tables are probably not going to be ordered, 
    /// therefore should not depend on it. Use a map of tables with a unique string identifier
    /// </summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Table> Tables {
      get { return tables_; }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public override bool Equals(object other) {
      // The as cast turns any object that is not a RowOrganizedPackage into null, which the typed
      // overload below reports as unequal.
      return Equals(other as RowOrganizedPackage);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public bool Equals(RowOrganizedPackage other) {
      if (ReferenceEquals(other, null)) {
        return false;
      }
      if (ReferenceEquals(other, this)) {
        return true;
      }
      // Fields are compared in declaration order and the first mismatch returns false. Unknown
      // fields take part through the static object.Equals, so two null sets count as equal, while
      // packages alike in every known field but holding different unrecognised data are unequal.
      if (Version != other.Version) return false;
      if (!Tables.Equals(other.Tables)) return false;
      return Equals(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public override int GetHashCode() {
      int hash = 1;
      // Starts at 1 and XORs in each field's hash. An empty Version is skipped, just as WriteTo
      // skips it. Equal packages have equal versions, tables and unknown fields, so they always
      // produce equal hashes.
      if (Version.Length != 0) hash ^= Version.GetHashCode();
      hash ^= Tables.GetHashCode();
      if (_unknownFields != null) {
        hash ^= _unknownFields.GetHashCode();
      }
      return hash;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public override string ToString() {
      // Renders the message as JSON text through the library's diagnostic formatter, so ToString
      // output follows the JSON mapping rather than the binary layout.
      return pb::JsonFormatter.ToDiagnosticString(this);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public void WriteTo(pb::CodedOutputStream output) {
      // Proto3 scalar rule: an empty Version is not written at all. Tag 10 is field 1 with wire
      // type 2, followed by a length prefix and the UTF-8 bytes. "v1.0" becomes the bytes 10, 4
      // and then four characters: 6 bytes in total.
      if (Version.Length != 0) {
        output.WriteRawTag(10);
        output.WriteString(Version);
      }
      // Writes one tag-18 record per map entry. An empty map writes nothing, so a package with no
      // tables and no version serialises to zero bytes.
      tables_.WriteTo(output, _map_tables_codec);
      if (_unknownFields != null) {
        _unknownFields.WriteTo(output);
      }
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public int CalculateSize() {
      int size = 0;
      if (Version.Length != 0) {
        // The 1 counts the single tag byte; ComputeStringSize already counts the length prefix.
        // For "v1.0" that gives 1 + 5 = 6, matching WriteTo. When a message is nested in another,
        // this result becomes its length prefix, so any drift from WriteTo corrupts the enclosing
        // message.
        size += 1 + pb::CodedOutputStream.ComputeStringSize(Version);
      }
      size += tables_.CalculateSize(_map_tables_codec);
      if (_unknownFields != null) {
        size += _unknownFields.CalculateSize();
      }
      return size;
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public void MergeFrom(RowOrganizedPackage other) {
      // A null source leaves this package untouched instead of throwing.
      if (other == null) {
        return;
      }
      // Proto3 merge rule: an empty version in other cannot clear this one. With this = "v1.0",
      // merging other = "" keeps "v1.0", while merging other = "v2.0" replaces it.
      if (other.Version.Length != 0) {
        Version = other.Version;
      }
      // Copies each of other's table entries into this map under the same key. Other's map itself
      // is left unchanged.
      tables_.Add(other.tables_);
      // The result is assigned back because the merge returns the set to keep, which can be a new
      // instance when this package had none.
      _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
    }

    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public void MergeFrom(pb::CodedInputStream input) {
      uint tag;
      // ReadTag returns 0 when the input, or the current nested-message limit, is exhausted, and
      // that ends the loop. Tags are matched as whole values of field number and wire type, so
      // field 1 arriving with another wire type falls to default and is kept as an unknown field.
      while ((tag = input.ReadTag()) != 0) {
        switch(tag) {
          default:
            // Stores the unrecognised field so that WriteTo can emit it again, which keeps data
            // from newer message layouts across a read-and-write round trip.
            _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
            break;
          case 10: {
            // A repeated tag 10 simply overwrites, so the last version in the stream wins.
            Version = input.ReadString();
            break;
          }
          case 18: {
            // Every tag-18 record in the stream is one map entry, so each occurrence adds or sets
            // one table under its key.
            tables_.AddEntriesFrom(input, _map_tables_codec);
            break;
          }
        }
      }
    }

    #region Nested types
    /// <summary>Container for nested types declared in the RowOrganizedPackage message type.</summary>
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    public static class Types {
      /// <summary>
      /// The message represents a table
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class Table : pb::IMessage<Table>
      {
        private static readonly pb::MessageParser<Table> _parser = new pb::MessageParser<Table>(() => new Table());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<Table> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 1 of the package's nested types must match this class's position in the
          // descriptor; the other nested classes use indexes 2 through 7 in the same way.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[1]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Table() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Table(Table other) : this() {
          // Sub-messages are cloned only when present. A null stays null in the copy, which keeps
          // the "not set" state that WriteTo and CalculateSize test before emitting each field.
          definition_ = other.definition_ != null ? other.definition_.Clone() : null;
          headersDefinition_ = other.headersDefinition_ != null ? other.headersDefinition_.Clone() : null;
          data_ = other.data_ != null ? other.data_.Clone() : null;
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Table Clone() {
          return new Table(this);
        }

        /// <summary>Field number for the "definition" field.</summary>
        public const int DefinitionFieldNumber = 1;
        /// <summary>
        /// Null means the field is unset. Unlike a scalar, a set but empty TableDefinition is still
        /// written as tag 10 plus a zero length byte (2 bytes), so null and empty serialise
        /// differently.
        /// </summary>
        private global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition definition_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition Definition {
          get { return definition_; }
          set {
            // Stores the given reference as is, so the Table and the caller then share one
            // TableDefinition instance. Assigning null clears the field.
            definition_ = value;
          }
        }

        /// <summary>Field number for the "headers_definition" field.</summary>
        public const int HeadersDefinitionFieldNumber = 2;
        private global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition headersDefinition_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition HeadersDefinition {
          get { return headersDefinition_; }
          set {
            headersDefinition_ = value;
          }
        }

        /// <summary>Field number for the "data" field.</summary>
        public const int DataFieldNumber = 3;
        private global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableData data_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableData Data {
          get { return data_; }
          set {
            data_ = value;
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as Table);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(Table other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          // The static object.Equals treats two nulls as equal and one null as unequal, and
          // otherwise defers to the sub-message's own field-by-field Equals.
          if (!object.Equals(Definition, other.Definition)) return false;
          if (!object.Equals(HeadersDefinition, other.HeadersDefinition)) return false;
          if (!object.Equals(Data, other.Data)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          // Null sub-messages are skipped so that an unset field contributes nothing, the same way
          // WriteTo leaves it out.
          if (definition_ != null) hash ^= Definition.GetHashCode();
          if (headersDefinition_ != null) hash ^= HeadersDefinition.GetHashCode();
          if (data_ != null) hash ^= Data.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Tags 10, 18 and 26 are fields 1, 2 and 3 with wire type 2. WriteMessage writes the
          // sub-message's size and then its body, so each sub-message's CalculateSize must agree
          // with its WriteTo.
          if (definition_ != null) {
            output.WriteRawTag(10);
            output.WriteMessage(Definition);
          }
          if (headersDefinition_ != null) {
            output.WriteRawTag(18);
            output.WriteMessage(HeadersDefinition);
          }
          if (data_ != null) {
            output.WriteRawTag(26);
            output.WriteMessage(Data);
          }
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          if (definition_ != null) {
            // One tag byte plus ComputeMessageSize, which counts both the length prefix and the
            // body. An empty Definition thus adds 1 + 1 = 2 bytes, the same 2 bytes WriteTo writes
            // for it.
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(Definition);
          }
          if (headersDefinition_ != null) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(HeadersDefinition);
          }
          if (data_ != null) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(Data);
          }
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(Table other) {
          if (other == null) {
            return;
          }
          // When this table lacks a sub-message that other has, an empty one is created first and
          // other's is merged into it. If this.Data is null and other.Data holds 3 rows, this.Data
          // becomes a new TableData with those 3 rows, never the same TableData object as other's.
          if (other.definition_ != null) {
            if (definition_ == null) {
              Definition = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition();
            }
            Definition.MergeFrom(other.Definition);
          }
          if (other.headersDefinition_ != null) {
            if (headersDefinition_ == null) {
              HeadersDefinition = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition();
            }
            HeadersDefinition.MergeFrom(other.HeadersDefinition);
          }
          if (other.data_ != null) {
            if (data_ == null) {
              Data = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableData();
            }
            Data.MergeFrom(other.Data);
          }
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 10: {
                // ReadMessage merges into the existing sub-message instead of replacing it. Two
                // tag-10 records in one stream therefore combine, and their column lists are
                // appended one after the other.
                if (definition_ == null) {
                  Definition = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition();
                }
                input.ReadMessage(Definition);
                break;
              }
              case 18: {
                if (headersDefinition_ == null) {
                  HeadersDefinition = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableDefinition();
                }
                input.ReadMessage(HeadersDefinition);
                break;
              }
              case 26: {
                if (data_ == null) {
                  Data = new global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.TableData();
                }
                input.ReadMessage(Data);
                break;
              }
            }
          }
        }
      }

      /// <summary>
      /// The message represents a table definition
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class TableDefinition : pb::IMessage<TableDefinition>
      {
        private static readonly pb::MessageParser<TableDefinition> _parser = new pb::MessageParser<TableDefinition>(() => new TableDefinition());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<TableDefinition> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 2 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[2]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableDefinition() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableDefinition(TableDefinition other) : this() {
          // Replaces the initializer's empty list with a clone of other's, so adding or removing
          // columns in the copy leaves the original's list unchanged.
          columns_ = other.columns_.Clone();
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableDefinition Clone() {
          return new TableDefinition(this);
        }

        /// <summary>Field number for the "columns" field.</summary>
        public const int ColumnsFieldNumber = 1;
        /// <summary>
        /// Each column is written as its own tag-10 record (field 1, wire type 2). Message elements
        /// are never packed, so N columns produce N separate records.
        /// </summary>
        private static readonly pb::FieldCodec<global::BelreVo.Protobuf.Stach.V2.Table.ColumnDefinition> _repeated_columns_codec
            = pb::FieldCodec.ForMessage(10, global::BelreVo.Protobuf.Stach.V2.Table.ColumnDefinition.Parser);
        private readonly pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.Table.ColumnDefinition> columns_ = new pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.Table.ColumnDefinition>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.Table.ColumnDefinition> Columns {
          get { return columns_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as TableDefinition);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(TableDefinition other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          // RepeatedField equality compares the elements pairwise in order, so the same columns
          // listed in a different order make two definitions unequal.
          if(!columns_.Equals(other.columns_)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          hash ^= columns_.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Columns go out in list order, and readers rebuild the list in that same order. An
          // empty list writes nothing.
          columns_.WriteTo(output, _repeated_columns_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          size += columns_.CalculateSize(_repeated_columns_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(TableDefinition other) {
          if (other == null) {
            return;
          }
          // Columns are appended, not matched. Merging a 3-column definition into a 2-column one
          // leaves 5 columns, including any repeats.
          columns_.Add(other.columns_);
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 10: {
                // Each tag-10 record appends one column, so the order on the wire becomes the
                // order of Columns.
                columns_.AddEntriesFrom(input, _repeated_columns_codec);
                break;
              }
            }
          }
        }
      }

      /// <summary>
      /// Carries a table's body: the rows in order, a string-keyed metadata map for the whole
      /// table, and a map from column name to a MapOfMetadata holding that column's own named
      /// items.
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class TableData : pb::IMessage<TableData>
      {
        private static readonly pb::MessageParser<TableData> _parser = new pb::MessageParser<TableData>(() => new TableData());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<TableData> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 3 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[3]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableData() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableData(TableData other) : this() {
          // Each of the three collections is replaced by its own clone, so the copy and the
          // original share no collection instance.
          rows_ = other.rows_.Clone();
          tableMetadata_ = other.tableMetadata_.Clone();
          columnMetadata_ = other.columnMetadata_.Clone();
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public TableData Clone() {
          return new TableData(this);
        }

        /// <summary>Field number for the "rows" field.</summary>
        public const int RowsFieldNumber = 1;
        /// <summary>
        /// Rows are stored as a repeated message field. Each row is one tag-10 record, and row
        /// order on the wire is the order of Rows.
        /// </summary>
        private static readonly pb::FieldCodec<global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row> _repeated_rows_codec
            = pb::FieldCodec.ForMessage(10, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Parser);
        private readonly pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row> rows_ = new pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::RepeatedField<global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row> Rows {
          get { return rows_; }
        }

        /// <summary>Field number for the "table_metadata" field.</summary>
        public const int TableMetadataFieldNumber = 2;
        /// <summary>
        /// Map entries for table metadata use outer tag 18 (field 2). Inside each entry the string
        /// key is at tag 10 and the MetadataItem at tag 18.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec _map_tableMetadata_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem.Parser), 18);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> tableMetadata_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>();
        /// <summary>
        ///This field represents the data for the whole table.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> TableMetadata {
          get { return tableMetadata_; }
        }

        /// <summary>Field number for the "column_metadata" field.</summary>
        public const int ColumnMetadataFieldNumber = 3;
        /// <summary>
        /// Outer tag 26 (field 3) holds one entry per column name. Each value is a MapOfMetadata
        /// that is itself a map, so an item is reached by a column name first and then by an item
        /// name.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata>.Codec _map_columnMetadata_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata.Parser), 26);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata> columnMetadata_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata>();
        /// <summary>
        ///Maps a column name to its metadata.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.MapOfMetadata> ColumnMetadata {
          get { return columnMetadata_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as TableData);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(TableData other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          // Row order matters for equality because the repeated field compares its elements
          // pairwise. The metadata maps are compared through MapField's own Equals.
          if(!rows_.Equals(other.rows_)) return false;
          if (!TableMetadata.Equals(other.TableMetadata)) return false;
          if (!ColumnMetadata.Equals(other.ColumnMetadata)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          hash ^= rows_.GetHashCode();
          hash ^= TableMetadata.GetHashCode();
          hash ^= ColumnMetadata.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Writes rows first, then table metadata, then column metadata, following field numbers
          // 1, 2, 3. Empty collections write nothing.
          rows_.WriteTo(output, _repeated_rows_codec);
          tableMetadata_.WriteTo(output, _map_tableMetadata_codec);
          columnMetadata_.WriteTo(output, _map_columnMetadata_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          size += rows_.CalculateSize(_repeated_rows_codec);
          size += tableMetadata_.CalculateSize(_map_tableMetadata_codec);
          size += columnMetadata_.CalculateSize(_map_columnMetadata_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(TableData other) {
          if (other == null) {
            return;
          }
          // Other's rows are appended after this table's rows, and other's metadata entries are
          // copied into this table's maps under their keys.
          rows_.Add(other.rows_);
          tableMetadata_.Add(other.tableMetadata_);
          columnMetadata_.Add(other.columnMetadata_);
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 10: {
                // Each tag-10 record appends one row. Rows spread across several records in the
                // stream are collected in the order they arrive.
                rows_.AddEntriesFrom(input, _repeated_rows_codec);
                break;
              }
              case 18: {
                tableMetadata_.AddEntriesFrom(input, _map_tableMetadata_codec);
                break;
              }
              case 26: {
                columnMetadata_.AddEntriesFrom(input, _map_columnMetadata_codec);
                break;
              }
            }
          }
        }
      }

      /// <summary>
      /// Holds one table row. It has a string Id, a RowType, a cell payload that is either an
      /// ordered ListValue (Cells) or a Struct keyed by name (Values), and maps of per-cell
      /// details, header-cell details and row metadata.
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class Row : pb::IMessage<Row>
      {
        private static readonly pb::MessageParser<Row> _parser = new pb::MessageParser<Row>(() => new Row());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<Row> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 4 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[4]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Row() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Row(Row other) : this() {
          // Scalars are copied directly and the three maps are cloned. The switch copies only the
          // active oneof member, so a source whose KindCase is None leaves kind_ null and
          // kindCase_ at None in the copy.
          id_ = other.id_;
          rowType_ = other.rowType_;
          cellDetails_ = other.cellDetails_.Clone();
          headerCellDetails_ = other.headerCellDetails_.Clone();
          rowMetadata_ = other.rowMetadata_.Clone();
          switch (other.KindCase) {
            case KindOneofCase.Cells:
              Cells = other.Cells.Clone();
              break;
            case KindOneofCase.Values:
              Values = other.Values.Clone();
              break;
          }

          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public Row Clone() {
          return new Row(this);
        }

        /// <summary>Field number for the "id" field.</summary>
        public const int IdFieldNumber = 1;
        private string id_ = "";
        /// <summary>
        /// It is the primary key of a row. For table with a header rows the key is <pkey>{}
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public string Id {
          get { return id_; }
          set {
            id_ = pb::ProtoPreconditions.CheckNotNull(value, "value");
          }
        }

        /// <summary>Field number for the "row_type" field.</summary>
        public const int RowTypeFieldNumber = 2;
        /// <summary>
        /// Body is the zero value, so it is the default and is never written; only Header reaches
        /// the wire.
        /// </summary>
        private global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType rowType_ = global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType.Body;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType RowType {
          get { return rowType_; }
          set {
            rowType_ = value;
          }
        }

        /// <summary>Field number for the "cells" field.</summary>
        public const int CellsFieldNumber = 3;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::Google.Protobuf.WellKnownTypes.ListValue Cells {
          // kind_ is returned only when the oneof case is Cells; otherwise the getter yields null.
          // The case test is what keeps the cast from ever meeting a Struct.
          get { return kindCase_ == KindOneofCase.Cells ? (global::Google.Protobuf.WellKnownTypes.ListValue) kind_ : null; }
          set {
            // Setting a non-null Cells replaces any Values, since both share kind_. Setting null
            // clears the whole oneof. If Values is active and Cells is set to null, KindCase
            // becomes None and Values also reads null.
            kind_ = value;
            kindCase_ = value == null ? KindOneofCase.None : KindOneofCase.Cells;
          }
        }

        /// <summary>Field number for the "values" field.</summary>
        public const int ValuesFieldNumber = 4;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::Google.Protobuf.WellKnownTypes.Struct Values {
          get { return kindCase_ == KindOneofCase.Values ? (global::Google.Protobuf.WellKnownTypes.Struct) kind_ : null; }
          set {
            // Mirrors the Cells setter: a non-null Struct displaces any Cells, and null clears
            // whichever member was active.
            kind_ = value;
            kindCase_ = value == null ? KindOneofCase.None : KindOneofCase.Values;
          }
        }

        /// <summary>Field number for the "cell_details" field.</summary>
        public const int CellDetailsFieldNumber = 5;
        /// <summary>
        /// Cell details use outer tag 42 (field 5, wire type 2), one record per entry. The key is
        /// at tag 10 and the CellDetail at tag 18 inside each entry.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail>.Codec _map_cellDetails_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail.Parser), 42);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail> cellDetails_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.CellDetail> CellDetails {
          get { return cellDetails_; }
        }

        /// <summary>Field number for the "header_cell_details" field.</summary>
        public const int HeaderCellDetailsFieldNumber = 6;
        /// <summary>
        /// Header cell details use outer tag 50 (field 6, wire type 2), with the same key and value
        /// tags inside each entry.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail>.Codec _map_headerCellDetails_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Parser), 50);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail> headerCellDetails_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail> HeaderCellDetails {
          get { return headerCellDetails_; }
        }

        /// <summary>Field number for the "row_metadata" field.</summary>
        public const int RowMetadataFieldNumber = 7;
        /// <summary>
        /// Row metadata uses outer tag 58 (field 7, wire type 2), again with key 10 and value 18
        /// inside each entry.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec _map_rowMetadata_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem.Parser), 58);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> rowMetadata_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>();
        /// <summary>
        /// Row metadata. It is for row metadata only, cell metadata is in cell_details.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> RowMetadata {
          get { return rowMetadata_; }
        }

        /// <summary>
        /// Shared storage for the Cells/Values oneof. It holds a ListValue, a Struct or null, and
        /// kindCase_ records which, because the object alone does not say which property was set.
        /// </summary>
        private object kind_;
        /// <summary>Enum of possible cases for the "kind" oneof.</summary>
        public enum KindOneofCase {
          /// <summary>
          /// Each case number equals the field number of its member (Cells 3, Values 4), and None
          /// is 0 for an empty oneof.
          /// </summary>
          None = 0,
          Cells = 3,
          Values = 4,
        }
        private KindOneofCase kindCase_ = KindOneofCase.None;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public KindOneofCase KindCase {
          get { return kindCase_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void ClearKind() {
          // Resets both the case and the stored object, so neither Cells nor Values reads back a
          // value afterwards.
          kindCase_ = KindOneofCase.None;
          kind_ = null;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as Row);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(Row other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          if (Id != other.Id) return false;
          if (RowType != other.RowType) return false;
          // Cells and Values are compared through their getters, which return null for the
          // inactive member. A row holding Cells therefore differs from one holding Values, and
          // two rows with no payload compare equal here.
          if (!object.Equals(Cells, other.Cells)) return false;
          if (!object.Equals(Values, other.Values)) return false;
          if (!CellDetails.Equals(other.CellDetails)) return false;
          if (!HeaderCellDetails.Equals(other.HeaderCellDetails)) return false;
          if (!RowMetadata.Equals(other.RowMetadata)) return false;
          if (KindCase != other.KindCase) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          if (Id.Length != 0) hash ^= Id.GetHashCode();
          // Default Body and empty Id are skipped. The oneof contributes its active member's hash,
          // and the cast case number 0, 3 or 4 is also mixed in.
          if (RowType != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType.Body) hash ^= RowType.GetHashCode();
          if (kindCase_ == KindOneofCase.Cells) hash ^= Cells.GetHashCode();
          if (kindCase_ == KindOneofCase.Values) hash ^= Values.GetHashCode();
          hash ^= CellDetails.GetHashCode();
          hash ^= HeaderCellDetails.GetHashCode();
          hash ^= RowMetadata.GetHashCode();
          hash ^= (int) kindCase_;
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          if (Id.Length != 0) {
            output.WriteRawTag(10);
            output.WriteString(Id);
          }
          // Tag 16 is field 2 with wire type 0 (varint). A Header row writes the bytes 16 and 1,
          // while a Body row writes nothing for this field.
          if (RowType != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType.Body) {
            output.WriteRawTag(16);
            output.WriteEnum((int) RowType);
          }
          // Only the active oneof member is written, so each row emits at most one of tags 26 and
          // 34.
          if (kindCase_ == KindOneofCase.Cells) {
            output.WriteRawTag(26);
            output.WriteMessage(Cells);
          }
          if (kindCase_ == KindOneofCase.Values) {
            output.WriteRawTag(34);
            output.WriteMessage(Values);
          }
          // The three maps follow the oneof so that output stays in field-number order 5, 6, 7.
          cellDetails_.WriteTo(output, _map_cellDetails_codec);
          headerCellDetails_.WriteTo(output, _map_headerCellDetails_codec);
          rowMetadata_.WriteTo(output, _map_rowMetadata_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          if (Id.Length != 0) {
            size += 1 + pb::CodedOutputStream.ComputeStringSize(Id);
          }
          if (RowType != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType.Body) {
            // A Header row adds 1 tag byte plus 1 byte for the varint value 1, which totals 2, as
            // in WriteTo.
            size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) RowType);
          }
          if (kindCase_ == KindOneofCase.Cells) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(Cells);
          }
          if (kindCase_ == KindOneofCase.Values) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(Values);
          }
          size += cellDetails_.CalculateSize(_map_cellDetails_codec);
          size += headerCellDetails_.CalculateSize(_map_headerCellDetails_codec);
          size += rowMetadata_.CalculateSize(_map_rowMetadata_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(Row other) {
          if (other == null) {
            return;
          }
          // Default values in other never overwrite this row. Merging a Body row with an empty Id
          // into a Header row with Id "r1" leaves Header and "r1" in place.
          if (other.Id.Length != 0) {
            Id = other.Id;
          }
          if (other.RowType != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType.Body) {
            RowType = other.RowType;
          }
          // Other's map entries are copied into this row's three maps under their keys.
          cellDetails_.Add(other.cellDetails_);
          headerCellDetails_.Add(other.headerCellDetails_);
          rowMetadata_.Add(other.rowMetadata_);
          // If both rows hold Cells, other's list values are merged into this row's ListValue. If
          // this row held Values and other holds Cells, the Cells getter reads null, so a new
          // ListValue is set and the Values payload is dropped.
          switch (other.KindCase) {
            case KindOneofCase.Cells:
              if (Cells == null) {
                Cells = new global::Google.Protobuf.WellKnownTypes.ListValue();
              }
              Cells.MergeFrom(other.Cells);
              break;
            case KindOneofCase.Values:
              if (Values == null) {
                Values = new global::Google.Protobuf.WellKnownTypes.Struct();
              }
              Values.MergeFrom(other.Values);
              break;
          }

          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 10: {
                Id = input.ReadString();
                break;
              }
              case 16: {
                // ReadEnum yields an int that is cast straight to RowType. A number with no named
                // member is kept as that raw value rather than rejected.
                RowType = (global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.Row.Types.RowType) input.ReadEnum();
                break;
              }
              case 26: {
                // A new ListValue is built, filled with the current Cells when that member is
                // active, then read into and assigned. Repeated tag-26 records therefore
                // accumulate, while a tag 26 that follows a tag 34 replaces Values.
                global::Google.Protobuf.WellKnownTypes.ListValue subBuilder = new global::Google.Protobuf.WellKnownTypes.ListValue();
                if (kindCase_ == KindOneofCase.Cells) {
                  subBuilder.MergeFrom(Cells);
                }
                input.ReadMessage(subBuilder);
                Cells = subBuilder;
                break;
              }
              case 34: {
                // Same pattern as Cells: an earlier Struct is merged into the new one only when
                // Values is active, so a Values record that follows Cells discards the Cells.
                global::Google.Protobuf.WellKnownTypes.Struct subBuilder = new global::Google.Protobuf.WellKnownTypes.Struct();
                if (kindCase_ == KindOneofCase.Values) {
                  subBuilder.MergeFrom(Values);
                }
                input.ReadMessage(subBuilder);
                Values = subBuilder;
                break;
              }
              case 42: {
                // Each tag-42, tag-50 or tag-58 record carries one map entry, which is added to
                // the matching map under its key.
                cellDetails_.AddEntriesFrom(input, _map_cellDetails_codec);
                break;
              }
              case 50: {
                headerCellDetails_.AddEntriesFrom(input, _map_headerCellDetails_codec);
                break;
              }
              case 58: {
                rowMetadata_.AddEntriesFrom(input, _map_rowMetadata_codec);
                break;
              }
            }
          }
        }

        #region Nested types
        /// <summary>Container for nested types declared in the Row message type.</summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static class Types {
          /// <summary>
          /// Body is 0, the proto3 default that WriteTo never emits. The OriginalName attributes
          /// give the names that reflection and JSON output use for each value.
          /// </summary>
          public enum RowType {
            [pbr::OriginalName("Body")] Body = 0,
            [pbr::OriginalName("Header")] Header = 1,
          }
        }
        #endregion

      }

      /// <summary>
      /// Carries details for one body cell: an integer group level, an optional CellDefinition, and
      /// a string-keyed map of cell metadata.
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class CellDetail : pb::IMessage<CellDetail>
      {
        private static readonly pb::MessageParser<CellDetail> _parser = new pb::MessageParser<CellDetail>(() => new CellDetail());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<CellDetail> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 5 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[5]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public CellDetail() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public CellDetail(CellDetail other) : this() {
          groupLevel_ = other.groupLevel_;
          // The CellDefinition is cloned only when present, and the metadata map is always
          // replaced by a clone, so the copy shares neither with its source.
          cellDefinition_ = other.cellDefinition_ != null ? other.cellDefinition_.Clone() : null;
          cellMetadata_ = other.cellMetadata_.Clone();
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public CellDetail Clone() {
          return new CellDetail(this);
        }

        /// <summary>Field number for the "group_level" field.</summary>
        public const int GroupLevelFieldNumber = 1;
        private int groupLevel_;
        /// <summary>
        /// For rows - indents, for headers levels. 0-9
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int GroupLevel {
          get { return groupLevel_; }
          set {
            groupLevel_ = value;
          }
        }

        /// <summary>Field number for the "cell_definition" field.</summary>
        public const int CellDefinitionFieldNumber = 2;
        private global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition cellDefinition_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition CellDefinition {
          get { return cellDefinition_; }
          set {
            cellDefinition_ = value;
          }
        }

        /// <summary>Field number for the "cell_metadata" field.</summary>
        public const int CellMetadataFieldNumber = 3;
        /// <summary>
        /// Cell metadata uses outer tag 26 (field 3). Inside each entry the key is at tag 10 and
        /// the MetadataItem at tag 18.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec _map_cellMetadata_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem.Parser), 26);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> cellMetadata_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> CellMetadata {
          get { return cellMetadata_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as CellDetail);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(CellDetail other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          if (GroupLevel != other.GroupLevel) return false;
          // A null CellDefinition matches only another null. The metadata maps are compared
          // through MapField's Equals.
          if (!object.Equals(CellDefinition, other.CellDefinition)) return false;
          if (!CellMetadata.Equals(other.CellMetadata)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          if (GroupLevel != 0) hash ^= GroupLevel.GetHashCode();
          if (cellDefinition_ != null) hash ^= CellDefinition.GetHashCode();
          hash ^= CellMetadata.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Tag 8 is field 1 as a varint, written only when non-zero. A level of 3 gives the bytes
          // 8 and 3. A negative level would be sign-extended to a 10-byte varint plus the tag.
          if (GroupLevel != 0) {
            output.WriteRawTag(8);
            output.WriteInt32(GroupLevel);
          }
          if (cellDefinition_ != null) {
            output.WriteRawTag(18);
            output.WriteMessage(CellDefinition);
          }
          cellMetadata_.WriteTo(output, _map_cellMetadata_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          if (GroupLevel != 0) {
            // The size must agree with WriteTo. A level of 3 counts 1 + 1 = 2 bytes, and a level
            // of 0 counts nothing.
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(GroupLevel);
          }
          if (cellDefinition_ != null) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(CellDefinition);
          }
          size += cellMetadata_.CalculateSize(_map_cellMetadata_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(CellDetail other) {
          if (other == null) {
            return;
          }
          // A zero level in other cannot reset this one, so merging can raise a level from 0 but
          // never lower it back to 0.
          if (other.GroupLevel != 0) {
            GroupLevel = other.GroupLevel;
          }
          // An empty CellDefinition is created when missing and other's is merged into it, so the
          // result is never other's own instance.
          if (other.cellDefinition_ != null) {
            if (cellDefinition_ == null) {
              CellDefinition = new global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition();
            }
            CellDefinition.MergeFrom(other.CellDefinition);
          }
          cellMetadata_.Add(other.cellMetadata_);
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 8: {
                GroupLevel = input.ReadInt32();
                break;
              }
              case 18: {
                if (cellDefinition_ == null) {
                  CellDefinition = new global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition();
                }
                input.ReadMessage(CellDefinition);
                break;
              }
              case 26: {
                // Each tag-26 record adds one metadata entry under its key.
                cellMetadata_.AddEntriesFrom(input, _map_cellMetadata_codec);
                break;
              }
            }
          }
        }
      }

      /// <summary>
      /// Describes one header cell: its column and row spans, its TableSource, the index of the
      /// body column it labels, an optional CellDefinition and a string-keyed map of cell metadata.
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class HeaderCellDetail : pb::IMessage<HeaderCellDetail>
      {
        private static readonly pb::MessageParser<HeaderCellDetail> _parser = new pb::MessageParser<HeaderCellDetail>(() => new HeaderCellDetail());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<HeaderCellDetail> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 6 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[6]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public HeaderCellDetail() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public HeaderCellDetail(HeaderCellDetail other) : this() {
          // The four scalar and enum fields are copied by value. The CellDefinition is cloned when
          // present and the metadata map is always cloned.
          colspan_ = other.colspan_;
          rowspan_ = other.rowspan_;
          source_ = other.source_;
          columnIndex_ = other.columnIndex_;
          cellDefinition_ = other.cellDefinition_ != null ? other.cellDefinition_.Clone() : null;
          cellMetadata_ = other.cellMetadata_.Clone();
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public HeaderCellDetail Clone() {
          return new HeaderCellDetail(this);
        }

        /// <summary>Field number for the "colspan" field.</summary>
        public const int ColspanFieldNumber = 1;
        private int colspan_;
        /// <summary>
        /// If a cell spans across multiple columns, then this is the number of columns the span covers.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int Colspan {
          get { return colspan_; }
          set {
            colspan_ = value;
          }
        }

        /// <summary>Field number for the "rowspan" field.</summary>
        public const int RowspanFieldNumber = 2;
        private int rowspan_;
        /// <summary>
        /// If a cell spans across multiple rows, then this is the number of rows the span covers.
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int Rowspan {
          get { return rowspan_; }
          set {
            rowspan_ = value;
          }
        }

        /// <summary>Field number for the "source" field.</summary>
        public const int SourceFieldNumber = 3;
        /// <summary>
        /// Starts at Unknown, the zero value, which WriteTo omits. A header cell that never had
        /// Source set therefore writes no tag 24.
        /// </summary>
        private global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource source_ = global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource.Unknown;
        /// <summary>
        /// Declares the origin of the table, how was it constructed
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource Source {
          get { return source_; }
          set {
            source_ = value;
          }
        }

        /// <summary>Field number for the "column_index" field.</summary>
        public const int ColumnIndexFieldNumber = 4;
        private int columnIndex_;
        /// <summary>
        /// Maps a column name and the index of its cell in a row of the body
        /// </summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int ColumnIndex {
          get { return columnIndex_; }
          set {
            columnIndex_ = value;
          }
        }

        /// <summary>Field number for the "cell_definition" field.</summary>
        public const int CellDefinitionFieldNumber = 5;
        private global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition cellDefinition_;
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition CellDefinition {
          get { return cellDefinition_; }
          set {
            cellDefinition_ = value;
          }
        }

        /// <summary>Field number for the "cell_metadata" field.</summary>
        public const int CellMetadataFieldNumber = 6;
        /// <summary>
        /// Cell metadata here uses outer tag 50 (field 6), unlike CellDetail's 26, because the
        /// field number differs. Inside each entry the key is still at tag 10 and the value at tag
        /// 18.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec _map_cellMetadata_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem.Parser), 50);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> cellMetadata_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> CellMetadata {
          get { return cellMetadata_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as HeaderCellDetail);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(HeaderCellDetail other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          if (Colspan != other.Colspan) return false;
          if (Rowspan != other.Rowspan) return false;
          // Every field takes part in equality, including ColumnIndex, so two header cells that
          // differ only in the body column they point to are unequal.
          if (Source != other.Source) return false;
          if (ColumnIndex != other.ColumnIndex) return false;
          if (!object.Equals(CellDefinition, other.CellDefinition)) return false;
          if (!CellMetadata.Equals(other.CellMetadata)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          if (Colspan != 0) hash ^= Colspan.GetHashCode();
          if (Rowspan != 0) hash ^= Rowspan.GetHashCode();
          if (Source != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource.Unknown) hash ^= Source.GetHashCode();
          if (ColumnIndex != 0) hash ^= ColumnIndex.GetHashCode();
          if (cellDefinition_ != null) hash ^= CellDefinition.GetHashCode();
          hash ^= CellMetadata.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Tags 8, 16, 24 and 32 are fields 1 to 4 as varints, and each is skipped at its zero
          // value. A ColumnIndex of 0 is therefore never written and reads back as 0, the same as
          // an unset index.
          if (Colspan != 0) {
            output.WriteRawTag(8);
            output.WriteInt32(Colspan);
          }
          if (Rowspan != 0) {
            output.WriteRawTag(16);
            output.WriteInt32(Rowspan);
          }
          if (Source != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource.Unknown) {
            output.WriteRawTag(24);
            output.WriteEnum((int) Source);
          }
          if (ColumnIndex != 0) {
            output.WriteRawTag(32);
            output.WriteInt32(ColumnIndex);
          }
          if (cellDefinition_ != null) {
            // Tag 42 is field 5 with wire type 2. The CellDefinition follows as a length-prefixed
            // message.
            output.WriteRawTag(42);
            output.WriteMessage(CellDefinition);
          }
          cellMetadata_.WriteTo(output, _map_cellMetadata_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          if (Colspan != 0) {
            // A Colspan of 2 counts 1 tag byte plus 1 value byte. Zero-valued fields add nothing,
            // matching the skips in WriteTo.
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(Colspan);
          }
          if (Rowspan != 0) {
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(Rowspan);
          }
          if (Source != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource.Unknown) {
            size += 1 + pb::CodedOutputStream.ComputeEnumSize((int) Source);
          }
          if (ColumnIndex != 0) {
            size += 1 + pb::CodedOutputStream.ComputeInt32Size(ColumnIndex);
          }
          if (cellDefinition_ != null) {
            size += 1 + pb::CodedOutputStream.ComputeMessageSize(CellDefinition);
          }
          size += cellMetadata_.CalculateSize(_map_cellMetadata_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(HeaderCellDetail other) {
          if (other == null) {
            return;
          }
          // Zero values in other are ignored. Merging a cell with ColumnIndex 0 into one with
          // ColumnIndex 4 keeps 4, so a merge cannot move an index back to 0.
          if (other.Colspan != 0) {
            Colspan = other.Colspan;
          }
          if (other.Rowspan != 0) {
            Rowspan = other.Rowspan;
          }
          if (other.Source != global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource.Unknown) {
            Source = other.Source;
          }
          if (other.ColumnIndex != 0) {
            ColumnIndex = other.ColumnIndex;
          }
          if (other.cellDefinition_ != null) {
            if (cellDefinition_ == null) {
              CellDefinition = new global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition();
            }
            CellDefinition.MergeFrom(other.CellDefinition);
          }
          cellMetadata_.Add(other.cellMetadata_);
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 8: {
                Colspan = input.ReadInt32();
                break;
              }
              case 16: {
                Rowspan = input.ReadInt32();
                break;
              }
              case 24: {
                // The enum number is cast straight to TableSource, so a value with no named member
                // is kept as a raw number.
                Source = (global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Types.HeaderCellDetail.Types.TableSource) input.ReadEnum();
                break;
              }
              case 32: {
                ColumnIndex = input.ReadInt32();
                break;
              }
              case 42: {
                if (cellDefinition_ == null) {
                  CellDefinition = new global::BelreVo.Protobuf.Stach.V2.Table.CellDefinition();
                }
                input.ReadMessage(CellDefinition);
                break;
              }
              case 50: {
                // Each tag-50 record adds one metadata entry under its key.
                cellMetadata_.AddEntriesFrom(input, _map_cellMetadata_codec);
                break;
              }
            }
          }
        }

        #region Nested types
        /// <summary>Container for nested types declared in the HeaderCellDetail message type.</summary>
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static class Types {
          /// <summary>
          /// Unknown is 0 and is the default that WriteTo never emits. None, Primary and Headers
          /// are written as varints 1, 2 and 3.
          /// </summary>
          public enum TableSource {
            [pbr::OriginalName("UNKNOWN")] Unknown = 0,
            [pbr::OriginalName("NONE")] None = 1,
            [pbr::OriginalName("PRIMARY")] Primary = 2,
            [pbr::OriginalName("HEADERS")] Headers = 3,
          }
        }
        #endregion

      }

      /// <summary>
      /// MapOfMetadata is a map of metadata item names to a metadata item that can be accessed by name.
      /// </summary>
      [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
      public sealed class MapOfMetadata : pb::IMessage<MapOfMetadata>
      {
        private static readonly pb::MessageParser<MapOfMetadata> _parser = new pb::MessageParser<MapOfMetadata>(() => new MapOfMetadata());
        private pb::UnknownFieldSet _unknownFields;

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pb::MessageParser<MapOfMetadata> Parser { get { return _parser; } }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public static pbr::MessageDescriptor Descriptor {
          // Index 7 of the package's nested types must match this class's position in the
          // descriptor.
          get { return global::BelreVo.Protobuf.Stach.V2.RowOrganizedPackage.Descriptor.NestedTypes[7]; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        pbr::MessageDescriptor pb::IMessage.Descriptor {
          get { return Descriptor; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public MapOfMetadata() {
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public MapOfMetadata(MapOfMetadata other) : this() {
          // The items map is replaced by a clone, so adding entries to the copy leaves the
          // source's map unchanged.
          items_ = other.items_.Clone();
          _unknownFields = pb::UnknownFieldSet.Clone(other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public MapOfMetadata Clone() {
          return new MapOfMetadata(this);
        }

        /// <summary>Field number for the "items" field.</summary>
        public const int ItemsFieldNumber = 1;
        /// <summary>
        /// The outer tag is 10 because items is field 1 of this message. The inner key tag is also
        /// 10, but it sits one level down, inside each entry record.
        /// </summary>
        private static readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec _map_items_codec
            = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>.Codec(pb::FieldCodec.ForString(10), pb::FieldCodec.ForMessage(18, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem.Parser), 10);
        private readonly pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> items_ = new pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem>();
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public pbc::MapField<string, global::BelreVo.Protobuf.Stach.V2.Table.MetadataItem> Items {
          get { return items_; }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override bool Equals(object other) {
          return Equals(other as MapOfMetadata);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public bool Equals(MapOfMetadata other) {
          if (ReferenceEquals(other, null)) {
            return false;
          }
          if (ReferenceEquals(other, this)) {
            return true;
          }
          // Equality rests only on the items map and the unknown fields, since those are the
          // message's only data.
          if (!Items.Equals(other.Items)) return false;
          return Equals(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override int GetHashCode() {
          int hash = 1;
          hash ^= Items.GetHashCode();
          if (_unknownFields != null) {
            hash ^= _unknownFields.GetHashCode();
          }
          return hash;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public override string ToString() {
          return pb::JsonFormatter.ToDiagnosticString(this);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void WriteTo(pb::CodedOutputStream output) {
          // Writes one tag-10 record per item. An empty map produces zero bytes, so an empty
          // MapOfMetadata nested in a column-metadata entry costs only that entry's own prefix
          // bytes.
          items_.WriteTo(output, _map_items_codec);
          if (_unknownFields != null) {
            _unknownFields.WriteTo(output);
          }
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public int CalculateSize() {
          int size = 0;
          size += items_.CalculateSize(_map_items_codec);
          if (_unknownFields != null) {
            size += _unknownFields.CalculateSize();
          }
          return size;
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(MapOfMetadata other) {
          if (other == null) {
            return;
          }
          // Other's items are copied into this map under their names, and other's map is left
          // unchanged.
          items_.Add(other.items_);
          _unknownFields = pb::UnknownFieldSet.MergeFrom(_unknownFields, other._unknownFields);
        }

        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        public void MergeFrom(pb::CodedInputStream input) {
          uint tag;
          while ((tag = input.ReadTag()) != 0) {
            switch(tag) {
              default:
                _unknownFields = pb::UnknownFieldSet.MergeFieldFrom(_unknownFields, input);
                break;
              case 10: {
                // Each tag-10 record read here is one name-to-item entry added to Items.
                items_.AddEntriesFrom(input, _map_items_codec);
                break;
              }
            }
          }
        }
      }

    }
    #endregion

  }

}

#endregion Designer generated code
