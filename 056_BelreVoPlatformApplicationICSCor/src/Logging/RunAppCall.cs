using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
	/// <summary>
	/// Call Logger Class
	/// </summary>
	public class RunAppCall : ITime
	{
		/// <summary>
		/// The contract on the getter expects this to be non-negative; the setter does not enforce
		/// it.
		/// </summary>
		private long _elapsedTimeInMilliseconds;

		/// <summary>
		/// Creates a call record of the specified type.
		/// </summary>
		/// <param name="type">The type.</param>
		public RunAppCall(string type)
		{
			// Type is checked only here; its public setter accepts any value.
			Contract.Requires(type != null);
			Type = type;
		}

		/// <summary>
		/// Gets or sets the type.
		/// </summary>
		public string Type { get; set; }

		/// <summary>
		/// Call Milliseconds
		/// </summary>
		public long Milliseconds
		{
			get
			{
				// Holds only if no negative value has been set.
				Contract.Ensures(Contract.Result<long>() >= 0);
				return _elapsedTimeInMilliseconds;
			}
			set
			{
				_elapsedTimeInMilliseconds = value;
			}
		}
	}
}
