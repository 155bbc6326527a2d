/*
 * Provides the static checks DataBucket builds its merges on. They detect NA-filled point lists,
 * find the first or last point with a non-NA date X, pick the n-th point with both values present,
 * and compare X values by data type. The index scans return -1 when nothing qualifies, which
 * callers use to decide when to replace the contents outright.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.Utilities;
using BelreVo.Platform.Application.ICS.Model;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.Extensions.FloatExtensions;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
	public static class DataBucketHelpers
	{
		/// <summary>
		/// Empty input returns false. Otherwise it returns true when every X is NA or every Y is
		/// NA, and stops early once both a real X and a real Y have been seen. Example:
		/// (NA,1),(NA,2) gives true; (1,NA),(NA,2) gives false at the second point.
		/// </summary>
		public static Boolean IsNaList( this IEnumerable<DataPoint> list )
		{
			if( !list.Any() )
			{
				return false;
			}
			var xNaCounter = true;
			var yNaCounter = true;

			foreach( DataPoint point in list )
			{
				if( point.X.Value != NA.Val )
				{
					xNaCounter = false;
				}
				if( point.Y.Value != NA.Val )
				{
					yNaCounter = false;
				}
				if( !xNaCounter && !yNaCounter ) { return false; }
			}

			return xNaCounter || yNaCounter;
		}

		/// <summary>
		/// Returns -1 for an empty list or when every X is NA.
		/// </summary>
		public static Int32 FirstNonNaDateTimeIndex( IList<DataPoint> data )
		{
			for( int i = 0; i < data.Count; ++i )
			{
				if( data[i].X.ValueAs<DateTime>() != NA.Val )
				{
					return i;
				}
			}

			return -1;
		}

		/// <summary>
		/// Scans from the end, so trailing NA points are passed over. Returns -1 when none is
		/// found.
		/// </summary>
		public static Int32 LastNonNaDateTimeIndex( IList<DataPoint> data )
		{

			for( int i = data.Count - 1; i >= 0; --i )
			{
				if( data[i].X.ValueAs<DateTime>() != NA.Val )
				{
					return i;
				}
			}

			return -1;
		}

		public static DataPoint GetDataPointAt( IEnumerable<DataPoint> data, Int32 index )
		{
			Contract.Requires( data != null );
			Contract.Requires( index >= 0 );

			DataPoint result = null;

			int i = -1;
			// The counter only advances on points where both x and y are valid, so index 0 returns
			// the first valid point, and an index past the valid points returns null.
			foreach( DataPoint point in data )
			{
				if( point.X.Value != NA.Val && point.Y.Value != NA.Val )
				{
					++i;
				}
				if( i == index )
				{
					result = point;
					break;
				}
			}

			return result;
		}

		public static Boolean IsDateTimeTypeXData( DataTypes types )
		{
			return types.X == DataType.DateTime || types.X == DataType.Date;
		}

		/// <summary>
		/// Float values are compared with the AlmostEqual tolerance check, and every other type
		/// uses ResultData.Equals.
		/// </summary>
		public static Boolean DataPointDimensionEquals( ResultData first, ResultData second, DataType type )
		{
			if( type == DataType.Float )
			{
				Single value = second.ValueAs<Single>();
				return first.ValueAs<Single>().AlmostEqual( value );
			}
			return first.Equals( second );
		}
	}
}
