using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Unfortunately this values can be either provided by converting an
	/// EqualsFdsFql formula result returned by FDS into an FqlResponse object
	/// or they may arise internally if fetching =FDS from FDS fails.
	///
	/// The fact that we have to serialize to #VALUE!'s is problematic for
	/// things like save validation, which ignores improperly typed cells.
	/// </summary>
	internal class FqlError : IFqlResponse, IEquatable<IFqlResponse>
	{
		public bool IsError
		{
			get
			{
				return true;
			}
		}

		public object Result
		{
			get
			{
				return null;
			}
		}

		public object Hyperlink
		{
			get
			{
				return null;
			}
		}
		public bool Equals(IFqlResponse other, IEqualityComparer<double> rounder)
		{
			return Equals(other);
		}

		public bool Equals(IFqlResponse other)
		{
			// Any error response counts as equal, whatever its origin.
			return other != null && other.IsError;
		}

		public override bool Equals(object other)
		{
			// This override compares only against FqlError, while the typed Equals accepts any
			// response whose IsError is true. GetHashCode is not overridden.
			return other is FqlError;
		}
	}
}
