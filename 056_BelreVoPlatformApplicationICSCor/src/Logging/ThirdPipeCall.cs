using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Core.Logging
{
	/// <summary>
	/// A class for integrating with LogInfoManager
	/// </summary>
	public class ThirdPipeCall : ITime
	{
		/// <summary>
		/// The contract on the getter expects this to be non-negative, but the setter does not
		/// check it.
		/// </summary>
		private long _elapsedTimeInMilliseconds;

		/// <summary>
		/// Both values are required non-null and cannot change after construction.
		/// </summary>
		public ThirdPipeCall(
			string type,
			string chainId)
		{
			Contract.Requires(type != null);
			Contract.Requires(chainId != null);
			Type = type;
			ChainId = chainId;
		}

		/// <summary>
		/// Time elapsed in milliseconds
		/// </summary>
		public long Milliseconds
		{
			get
			{
				// Holds only if callers never set a negative value.
				Contract.Ensures(Contract.Result<long>() >= 0);
				return _elapsedTimeInMilliseconds;
			}
			set
			{
				_elapsedTimeInMilliseconds = value;
			}
		}

		/// <summary>
		/// Type of the call to ThirdPipe.  (ICS)
		/// </summary>
		public string Type { get; private set; }

		/// <summary>
		/// ChainId
		/// </summary>
		public string ChainId { get; private set; }
	}
}
