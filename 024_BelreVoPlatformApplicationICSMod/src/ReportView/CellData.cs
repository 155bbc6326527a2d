/*
 * Immutable value that pairs an integer X index with a comparable Y value; both are set once by
 * the constructor and exposed read-only.
 */
using System;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.Core.IEnumerableExtensions;
using JetBrains.Annotations;

namespace BelreVo.Platform.Application.ICS.Model.ReportView
{
	public struct CellData
	{
		private readonly int _xIndex;

		[NotNull]
		private readonly IComparable _yData;
		public int XIndex => _xIndex;
		[NotNull]
		public IComparable YData => _yData;

		public CellData(int xIndex, [NotNull] IComparable yData)
		{
			// The contract check enforces the non-null Y value that the annotations declare.
			Contract.Requires(null != yData);
			_xIndex = xIndex;
			_yData = yData;
		}
	}

}
