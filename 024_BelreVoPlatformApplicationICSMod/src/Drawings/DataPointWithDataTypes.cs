/*
 * Pairs an X and a Y DataPointComponent into one immutable point; both parts must be non-null.
 */
using BelreVo.Platform.Application.ICS.General;

namespace BelreVo.Platform.Application.ICS.Model.Drawings
{
    public class DataPointWithDataTypes
    {
        private readonly DataPointComponent _x;
        private readonly DataPointComponent _y;

        public DataPointComponent X
        {
            get { return _x; }
        }

        public DataPointComponent Y
        {
            get { return _y; }
        }

        /// <summary>
        /// Each part keeps its own tag, so X and Y may differ in DataType.
        /// </summary>
        public DataPointWithDataTypes(DataPointComponent x, DataPointComponent y)
        {
            System.Diagnostics.Contracts.Contract.Requires(x != null);
            System.Diagnostics.Contracts.Contract.Requires(y != null);
            _x = x;
            _y = y;
        }
    }
}
