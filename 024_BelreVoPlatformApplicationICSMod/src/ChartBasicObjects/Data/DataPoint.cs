/*
 * Holds an immutable pair of ResultData values for x and y, compared by their wrapped Value. The
 * untyped constructors wrap raw objects through ResultData.Create, and With builds a copy that
 * replaces only the coordinates supplied.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	public sealed class DataPoint : IEquatable<DataPoint>
	{
		public readonly ResultData X;
		public readonly ResultData Y;

		[Obsolete("Please specificy the type explicitly where possible")]
		public DataPoint(IComparable x, IComparable y)
			: this(ResultData.Create(x), ResultData.Create(y)) {}

		public DataPoint(ResultData x, ResultData y)
		{
			X = x;
			Y = y;
		}

		[Obsolete("Please specificy the type explicitly where possible")]
		public DataPoint(object x, object y)
		{
			// An argument that is already a ResultData is kept as it is instead of being wrapped a
			// second time.
			X = x as ResultData ?? ResultData.Create(x);
			Y = y as ResultData ?? ResultData.Create(y);
		}

		public override bool Equals(object obj)
		{
			if (obj == null)
				return false;

			if (ReferenceEquals(this, obj))
				return true;

			return obj is DataPoint && Equals((DataPoint) obj);
		}

		public override int GetHashCode()
		{
			// XOR of the value hashes stays consistent with Equals, since both use Value. A point
			// and its mirror, such as (1,2) and (2,1), get the same hash.
			return X.Value.GetHashCode() ^ Y.Value.GetHashCode();
		}

		public bool Equals(DataPoint other)
		{
			if (other == null)
				return false;

			if (ReferenceEquals(this, other))
				return true;

			return X.Value.Equals(other.X.Value) && Y.Value.Equals(other.Y.Value);
		}

		public override string ToString()
		{
			var result = string.Format("X: '{0}', Y: '{1}'", X.Value, Y.Value);
			Contract.Ensures(result != null);

			return result;
		}

		/// <summary>
		/// A null argument keeps the current coordinate, so With cannot clear one. The ResultData
		/// kept this way goes through the object constructor unchanged.
		/// </summary>
		public DataPoint With(object x = null, object y = null)
		{
			return new DataPoint(x ?? X, y ?? Y);
		}

		public DataPoint With(ResultData x = null, ResultData y = null)
		{
			return new DataPoint(x ?? X, y ?? Y);
		}
	}
}
