/*
 * Exception types for data that cannot be recovered; the subclass also carries the numeric id of
 * the missing real-time field.
 */
using System;

namespace RtdServer
{
	public class DataUnrecoverableException : Exception
	{
		public DataUnrecoverableException(string message) : base(message) { }
	}

	public class RealTimeFieldMissingException : DataUnrecoverableException
	{
		public int MissingFieldId { get; private set; }

		public RealTimeFieldMissingException(int missingFieldId, string message = null) : base(message)
		{
			MissingFieldId = missingFieldId;
		}

	}
}
