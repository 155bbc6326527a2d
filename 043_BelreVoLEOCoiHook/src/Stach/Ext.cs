/*
 * Copies inclusive index ranges out of one- and two-dimensional arrays into new zero-based arrays.
 */
using Google.Protobuf.Collections;

namespace BelreVo.LEO.CoiHook.Stach {
    public static class Ext
    {
        /// <summary>
        /// Both bounds are inclusive, so Slice(2, 4) returns three elements: source[2], source[3]
        /// and source[4].
        /// </summary>
        public static T[] Slice<T>(this T[] source, int fromIdx, int toIdx)
        {
            T[] arr = new T[toIdx - fromIdx + 1];
            int slice_i = 0;
            for (int i = fromIdx; i <= toIdx; ++i)
            {
                arr[slice_i++] = source[i];
            }
            return arr;
        }

        /// <summary>
        /// The same inclusive rule applies to rows and to columns; rows 0 to 1 and columns 1 to 3
        /// give a 2x3 array.
        /// </summary>
        public static T[,] Slice<T>(this T[,] source, int fromIdxRank0, int toIdxRank0, int fromIdxRank1, int toIdxRank1)
        {
            T[,] arr = new T[(toIdxRank0 - fromIdxRank0 + 1), (toIdxRank1 - fromIdxRank1 + 1)];
            for (int i = fromIdxRank0, slice_i0 = 0; i <= toIdxRank0; ++i, ++slice_i0)
            {
                for (int j = fromIdxRank1, slice_i1 = 0; j <= toIdxRank1; ++j, ++slice_i1)
                {
                    arr[slice_i0, slice_i1] = source[i, j];
                }
            }
            return arr;
        }
    }
}
