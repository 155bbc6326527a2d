/*
 * Supplies the current UTC time by reading the system clock on each access.
 */
using System;

namespace BelraFen
{
	public class DefaultDateTimeProvider : IDateTimeProvider
	{
		public DateTime UtcNow
		{
			get { return DateTime.UtcNow; }
		}
	}
}
