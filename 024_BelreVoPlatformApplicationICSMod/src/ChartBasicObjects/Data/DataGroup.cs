using System.Collections.Generic;
using System.Linq;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    /// <summary>
    /// Implementation of <see cref="IDataGroup"/> based <see cref="List{T}"/> collection and <see cref="ICS_Data"/> type.
    /// </summary>
    [System.Serializable]
    public class DataGroup : IDataGroup
    {
        /// <summary>
        /// Data set container.
        /// </summary>
        private readonly IList<ICS_Data> _dataSet;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataGroup"/> class.
        /// </summary>
        /// <param name="inputData">Input data enumeration.</param>
        public DataGroup(IEnumerable<ICS_Data> inputData)
        {
            // The input is copied into a new list, so later changes to the caller's sequence do
            // not show up in this group; null input throws.
            _dataSet = new List<ICS_Data>(inputData);
        }

        /// <summary>
        /// Gets an data set from this instance.
        /// </summary>
        /// <value>
        /// The data set.
        /// </value>
        public IEnumerable<ICS_Data> DataSet
        {
            // Returns the internal list itself, so a caller casting it back to a list could change
            // the group.
            get { return _dataSet; }
        }
    }
}
