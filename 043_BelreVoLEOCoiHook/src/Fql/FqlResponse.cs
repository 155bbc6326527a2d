using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Contains results of an =FDS fql request that can be serialized into a
	/// single cell.  Unfortunately, for serializations of errors, we must
	/// use the FqlError class's object to signal to our serialization
	/// functions that they should fill that cell with an ExcelError.  This is
	/// problematic because the values can be either provided by converting an
	/// EqualsFdsFql formula result returned by FDS into an FqlResponse object
	/// or they may arise internally if fetching =FDS from FDS fails.
	///
	/// The fact that we have to serialize to #VALUE!'s is problematic for
	/// things like save validation, which ignores improperly typed cells.
	/// </summary>
	internal class FqlResponse : IFqlResponse, IEquatable<IFqlResponse>
	{
		private readonly object _result;
		private readonly object _hyperlink;

		public FqlResponse(object result, object hyperlink)
		{
			_result = result;
			_hyperlink = hyperlink;
		}

		public bool IsError
		{
			get
			{
				return false;
			}
		}

		public object Result
		{
			get
			{
				return _result;
			}
		}

		public object Hyperlink
		{
			get
			{
				return _hyperlink;
			}
		}

		public bool Equals(IFqlResponse other)
		{
			// Doubles are compared exactly unless a rounding comparer is passed in.
			return Equals(other, EqualityComparer<double>.Default);
		}

		public bool Equals(IFqlResponse other, IEqualityComparer<double> rounder)
		{
			if (other == null)
			{
				return false;
			}
			if (ReferenceEquals(this, other))
			{
				return true;
			}
			// An error response never equals a successful one.
			return !other.IsError && new ResultComparer(rounder).Equals(Result, other.Result);
		}

		public override bool Equals(object other)
		{
			return other is IFqlResponse && Equals((IFqlResponse) other);
		}
	}
}
