using System;
using System.Linq;
using BelreVo.Protobuf.Stach.V2;
using BelreVo.Utilities.Atlas;
using Google.Protobuf.Collections;
using Google.Protobuf.WellKnownTypes;

namespace BelreVo.LEO.CoiHook.CydaDex
{
    /// <inheritdoc />
    /// <summary>
    /// The ChunkMetadata provides the ALVATEC Offset and Dimensions from the provided service chunk. Nothing more, nothing less.
    /// And because this is such an od drive, this thing has mutable state, because it's the only way to work everywhere else.
    /// </summary>
    public class ChunkMetadata : IChunkMetadata
    {
        /// <summary>
        /// Key of the struct inside the primary table's metadata that carries the chunk's position
        /// and size.
        /// </summary>
        internal const string ChunkMetadataStructKey = "tableMetadata";

        /// <summary>
        /// x and y are offsets and lenX and lenY are counts, all required; a missing one throws
        /// ArgumentException instead of defaulting to zero.
        /// </summary>
        internal const string ColumnOffsetKey = "x";

        internal const string RowOffsetKey = "y";

        internal const string ColumnCountKey = "lenX";

        internal const string RowCountKey = "lenY";

        /// <inheritdoc />
        public int ColumnOffset { get; set; }

        /// <inheritdoc />
        public int ColumnCount { get; set; }

        /// <inheritdoc />
        public int RowOffset { get; set; }

        /// <inheritdoc />
        public int RowCount { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="ChunkMetadata"/> class.
        /// </summary>
        /// <param name="chunk">The Service protobuf response Chunk.</param>
        /// <exception cref="ArgumentNullException">Any item is <c>null</c></exception>
        /// <exception cref="ArgumentException"><paramref name="chunk"/> is missing required metadata.</exception>
        public ChunkMetadata(Package chunk)
        {
            if (chunk == null)
            {
                throw new ArgumentNullException(nameof(chunk));
            }

            // Only the first primary table is read; First throws if the chunk lists no primary
            // table id.
            var table = chunk.Tables[chunk.PrimaryTableIds.First()];
            if (!table.Data.Metadata.Items.ContainsKey(ChunkMetadataStructKey))
            {
                throw new ArgumentException($"Table must contain metadata item key of {ChunkMetadataStructKey}");
            }

            // Assumes the metadata value is a struct; any other value kind is not checked here.
            var tableMetadataStruct = table.Data.Metadata.Items[ChunkMetadataStructKey].Value.StructValue;

            if (!tableMetadataStruct.Fields.ContainsKey(ColumnOffsetKey))
            {
                throw new ArgumentException($"Struct must contain key of {ColumnOffsetKey}");
            }

            if (!tableMetadataStruct.Fields.ContainsKey(ColumnCountKey))
            {
                throw new ArgumentException($"Struct must contain key of {ColumnCountKey}");
            }

            if (!tableMetadataStruct.Fields.ContainsKey(RowOffsetKey))
            {
                throw new ArgumentException($"Struct must contain key of {RowOffsetKey}");
            }

            if (!tableMetadataStruct.Fields.ContainsKey(RowCountKey))
            {
                throw new ArgumentException($"Struct must contain key of {RowCountKey}");
            }


            // Properties stay settable after construction so callers can adjust the position
            // later.
            ColumnOffset = tableMetadataStruct.Fields[ColumnOffsetKey].AsInt();
            ColumnCount = tableMetadataStruct.Fields[ColumnCountKey].AsInt();

            RowOffset = tableMetadataStruct.Fields[RowOffsetKey].AsInt();
            RowCount = tableMetadataStruct.Fields[RowCountKey].AsInt();
        }

    }
}
