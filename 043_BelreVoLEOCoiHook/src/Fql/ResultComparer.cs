/*
 * Compares FQL results by structure: nulls and type mismatches are decided at once, and 2-D tables
 * need equal dimensions before cells are compared. Arrays are compared element by element, float
 * or double pairs go through the rounding comparer, and nested elements recurse through this same
 * comparer.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Compares response objects in a way appropriate for evaluations of EqualsFdsFql functions.
	/// </summary>
	internal class ResultComparer : IEqualityComparer<object>
	{
		private readonly IEqualityComparer<double> _roundedEqual;

		public ResultComparer(IEqualityComparer<double> rounder)
		{
			_roundedEqual = rounder;
		}

		public bool Equals(object x, object y)
		{
			if (x == null || y == null)
			{
				return x == y;
			}

			if (x.GetType() != y.GetType())
			{
				return false;
			}

			var xTable = x as object[,];
			if (xTable != null)
			{
				var yTable = (object[,]) y;

				if (xTable.GetLength(0) != yTable.GetLength(0) || xTable.GetLength(1) != yTable.GetLength(1))
				{
					return false;
				}

				// Cast flattens a table in row-major order, so when the dimensions match the two
				// sequences line up cell for cell.
				return xTable.Cast<object>().SequenceEqual(yTable.Cast<object>(), this);
			}

			var xList = x as object[];
			if (xList != null)
			{
				var yList = (object[]) y;
				return xList.SequenceEqual(yList, this);
			}

			return ElementsEqual(x, y);
		}

		private bool ElementsEqual(object x, object y)
		{
			// Compare floats with rounding
			if ((x is float && y is float) || (x is double && y is double))
			{
				return _roundedEqual.Equals(Convert.ToDouble(x), Convert.ToDouble(y));
			}

			return object.Equals(x, y);
		}

		public int GetHashCode(object obj)
		{
			// Hashes by type only, which agrees with Equals because equal values always share a
			// type.
			return obj == null ? 0 : obj.GetType().GetHashCode();
		}
	}
}
