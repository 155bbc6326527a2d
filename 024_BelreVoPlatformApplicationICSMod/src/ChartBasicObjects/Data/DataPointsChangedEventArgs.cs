/*
 * Immutable event data for a change to a sequence of data points: the kind of operation, the first
 * index it touches and whether handling it is required.
 */
using System;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	public class DataPointsChangedEventArgs : EventArgs
	{
		private readonly int _firstAffectedIndex;
		private readonly DataOperationType _dataOperation;
		private readonly bool _isRequired;

		public int FirstAffectedIndex { get { return _firstAffectedIndex; } }
		public DataOperationType DataOperation { get { return _dataOperation; } }
		public bool IsRequired { get { return _isRequired; } }

		/// <summary>
		/// The shorter constructor marks the change as required.
		/// </summary>
		public DataPointsChangedEventArgs(DataOperationType dataOperation, int firstAffectedIndex) : this(dataOperation, firstAffectedIndex, true) {}

		public DataPointsChangedEventArgs(DataOperationType dataOperation, int firstAffectedIndex, bool isRequired)
		{
			_dataOperation = dataOperation;
			_firstAffectedIndex = firstAffectedIndex;
			_isRequired = isRequired;
		}
	}
}
