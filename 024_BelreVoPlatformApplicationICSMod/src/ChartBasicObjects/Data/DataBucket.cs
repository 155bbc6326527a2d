/*
 * Holds one chart series as an observable list of DataPoint values, typed by a DataTypes that
 * picks how incoming data is merged. Callers replace the whole list, overwrite the last point,
 * append, or merge new points in. When X is a date or time, appends and merges keep time order by
 * dropping points older than the newest non-NA time. Merges and appends run inside
 * _data.GetFirstAffectedIndferOnCollectionChanged, whose int result goes back to the caller.
 * DataBucketHelpers supplies the NA checks, the index scans and the X comparison the merges rely
 * on.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;
using BelreVo.Platform.Application.ICS.Core;
using BelreVo.Platform.Application.ICS.Model.DataDefinition;
using BelreVo.Platform.Application.ICS.ICS_Data_Fetcher;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Extensions.FloatExtensions;
using BelreVo.Platform.Application.ICS.Utilities;

namespace BelreVo.Platform.Application.ICS.Model.ChartBasicObjects.Data
{
    public class DataBucket : ICollection<DataPoint>
    {
        /// <summary>
        /// Backing store; every public mutation works on this one instance rather than swapping it,
        /// so the same list object stays in place across replaces and merges.
        /// </summary>
        private BulkObservableCollection<DataPoint> _data;

        private const int UpperLimit = 50000;

        private const int ResizeSize = 25000;

		public DataTypes	DataTypes	{ get; private set; }

        public DataBucket( DataTypes types )
        {
            if (types == null) throw new ArgumentNullException("types");

            _data = new BulkObservableCollection<DataPoint>();
			DataTypes = types;
        }

        /// <summary>
        /// Below UpperLimit (50000 points) this does nothing and returns false. At or above it, the
        /// contents are rebuilt from the last ResizeSize (25000) points and it returns true.
        /// </summary>
        public bool ResizeIfNeeded()
        {
            if( Count < UpperLimit ) return false;

            var lastData = _data.TakeLast( ResizeSize );
            Clear();
            _data.AddRange( lastData );
            return true;
        }

        /// <summary>
        /// True only when the bucket holds exactly one point and that point has an NA X or an NA Y,
        /// which AppendDateTimeDataCore treats as placeholder data to discard.
        /// </summary>
        public bool IsCurrentDataInvalid => 1 == _data.Count && DataBucketHelpers.IsNaList( _data );
        public bool IsDataNaList => DataBucketHelpers.IsNaList( _data );

        /// <summary>
        /// A null types keeps the current DataTypes. Returns -1 when the bucket ends up empty and 0
        /// otherwise.
        /// </summary>
        public int ReplaceAll( IEnumerable<DataPoint> data, DataTypes types )
        {
            if (data == null) throw new ArgumentNullException("data");

            Clear();
            if( types != null )
            {
                DataTypes = types;
            }
            _data.AddRange( data );

            return !_data.Any() ? -1 : 0;
        }

        /// <summary>
        /// Only the last incoming point is used. On an empty bucket it is added as is. Otherwise
        /// the existing last X is kept and only Y is taken from it: old last (10:00, 5) plus
        /// incoming (10:01, 7) gives (10:00, 7). Returns the index of the last point, or -1 for
        /// empty input.
        /// </summary>
        public int ReplaceLast( IEnumerable<DataPoint> data )
        {
            if (data == null) throw new ArgumentNullException("data");

            if( !data.Any() ) return -1;

            DataPoint dataPoint = data.Last();
            if( !_data.Any() )
            {
                _data.Add( dataPoint );
            }
            else
            {
                DataPoint oldData = new DataPoint( _data.Last().X.Value, dataPoint.Y.Value );
                _data[_data.Count - 1] = oldData;
            }
            return _data.Count - 1;
        }

        public int AppendDateTimeData( IEnumerable<DataPoint> appendList )
        {
            if (appendList == null) throw new ArgumentNullException("appendList");

			return _data.GetFirstAffectedIndferOnCollectionChanged( data => AppendDateTimeDataCore( appendList ) );
		}

        /// <summary>
        /// Throws unless X is Date or DateTime. Empty input or input whose X or Y values are all NA
        /// is ignored.
        /// </summary>
        private void AppendDateTimeDataCore( IEnumerable<DataPoint> appendList )
        {
            if (!(DataBucketHelpers.IsDateTimeTypeXData( DataTypes ))) throw new InvalidOperationException();

            if( !appendList.Any() || DataBucketHelpers.IsNaList( appendList ) ) return;

            if( IsCurrentDataInvalid )
            {
                // Lose garbage data
                _data.Clear();
            }

            // With no non-NA time to compare against, the whole list is appended unfiltered.
            var lastIndex = DataBucketHelpers.LastNonNaDateTimeIndex( _data );
            if( !_data.Any() || lastIndex < 0 )
            {
                _data.AddRange( appendList );
            }
            else
            {
                var lastTime = _data[lastIndex].X.ValueAs<DateTime>();

                // Items earlier than the running last time are skipped, while equal times are
                // appended. From a last time of 10:00, the input 9:59, 10:00, 10:05 appends 10:00
                // and 10:05.
                foreach( var item in appendList )
                {
                    DateTime time = item.X.ValueAs<DateTime>();
                    if( time < lastTime ) continue;

                    lastTime = time;
                    _data.Add( item );
                }
            }
        }

        public int UpdateExistingPoints( IEnumerable<DataPoint> dataToMergeIn )
        {
            if (dataToMergeIn == null) throw new ArgumentNullException("dataToMergeIn");

            return _data.GetFirstAffectedIndferOnCollectionChanged(
                data => MergeCore( dataToMergeIn, ReplaceWithDataPoints )
            );
        }

        public int MergeInto( IEnumerable<DataPoint> dataToMergeIn )
        {
            if (dataToMergeIn == null) throw new ArgumentNullException("dataToMergeIn");

            return _data.GetFirstAffectedIndferOnCollectionChanged(
                data => MergeCore( dataToMergeIn, TrueMerge )
            );
        }

        /// <summary>
        /// Date and time X data always goes through ReplaceLastAndAppendIfNeeded, so the algorithm
        /// passed in only applies to other X types.
        /// </summary>
        private void MergeCore( IEnumerable<DataPoint> data, Action<IEnumerable<DataPoint>> algorithm )
        {
            if (algorithm == null) throw new ArgumentNullException("algorithm");

            if ( !data.Any() ) return;

            if ( DataBucketHelpers.IsNaList( data ) ) return;

            if ( DataBucketHelpers.IsDateTimeTypeXData( DataTypes ) )
            {
                ReplaceLastAndAppendIfNeeded( data );
            }
            else
            {
                algorithm.Invoke( data );
            }
        }

        /// <summary>
        /// Existing points with a matching X are overwritten first. Then new points with a non-NA X
        /// and no matching X are combined with the existing points and sorted by X. Existing points
        /// whose X is NA are not kept. Example: existing X 1, 3 and new X 2, 3 give X 1, 2, 3, with
        /// the point at 3 taken from the new data.
        /// </summary>
        private void TrueMerge( IEnumerable<DataPoint> newData )
        {
            ReplaceWithDataPoints( newData );
            var mergePointsList = newData.Where( hopeItsNotNa => hopeItsNotNa.X.Value != NA.Val )
                                          .Where( newDataPoint => !_data.Any(
                                              oldDataPoint => DataBucketHelpers.DataPointDimensionEquals( oldDataPoint.X, newDataPoint.X, DataTypes.X ) ) );
            var mergedValues = _data.Where( x => x.X.Value != NA.Val )
                                    .Union( mergePointsList )
                                    .OrderBy( dp => dp.X.Value )
                                    .ToList();

            _data.Clear();
            _data.AddRange( mergedValues );
        }

        /// <summary>
        /// Skipped when the bucket is empty or its X or Y values are all NA. Each new point
        /// replaces only the first existing point whose X matches, using a tolerance when X is
        /// Float.
        /// </summary>
        private void ReplaceWithDataPoints( IEnumerable<DataPoint> data )
        {
            if ( !_data.Any() || IsDataNaList ) return;

            foreach ( DataPoint item in data )
            {
                if ( item.X.Value == NA.Val ) continue;

                for ( int i = 0; i < _data.Count; i++ )
                {
                    if ( DataBucketHelpers.DataPointDimensionEquals( _data[i].X, item.X, DataTypes.X ) )
                    {
                        _data[i] = item;
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// With no non-NA time in the bucket, the merge list replaces the contents outright.
        /// </summary>
        private void ReplaceLastAndAppendIfNeeded( IEnumerable<DataPoint> mergeDataList )
        {
            Contract.Assert( DataBucketHelpers.IsDateTimeTypeXData( DataTypes ) );

            int lastNonNaIndex = DataBucketHelpers.LastNonNaDateTimeIndex( _data );
            if ( lastNonNaIndex < 0 )
            {
                _data.Clear();
                _data.AddRange( mergeDataList );
                return;
            }

            // Trailing points with an NA X are removed, so currentEnd points at the newest real
            // time before merging.
            int currentEnd = _data.Count - 1;
            if ( currentEnd > lastNonNaIndex )
            {
                _data.RemoveRange( lastNonNaIndex + 1, currentEnd - lastNonNaIndex );
            }

            DateTime lastTime = _data[lastNonNaIndex].X.ValueAs<DateTime>();
            currentEnd = _data.Count - 1;

            // An equal time overwrites the current last point, and a later time is appended and
            // becomes the new last time. Earlier or NA times are skipped. From a last time of
            // 10:00, the input 10:00, 10:05 overwrites the 10:00 point and appends 10:05.
            foreach ( DataPoint item in mergeDataList )
            {
                var newTime = item.X.ValueAs<DateTime>();
                if ( newTime == NA.Val || newTime < lastTime ) continue;

                if ( newTime == lastTime )
                {
                    _data[currentEnd] = item;
                }
                else
                {
                    _data.Add( item );

                    lastTime = newTime;
                    ++currentEnd;
                }
            }
        }

        #region IEnumerable

        IEnumerator IEnumerable.GetEnumerator()
        {
            var enumerator = GetEnumerator();
            Contract.Ensures( enumerator != null, "Contract.Result<IEnumerator>() != null" );

            return enumerator;
        }

        /// <summary>
        /// Returns null instead of throwing for a negative index or one at or past Count.
        /// </summary>
        public DataPoint ElementAtOrDefault( Int32 index )
        {
            if( index < 0 || index >= _data.Count )
                return null;

            return _data[index];
        }

        #endregion

        #region ICollection

        public void Clear()
        {
            _data.Clear();
            Contract.Ensures( ( (ICollection<DataPoint>)this ).Count == 0, "this.Count == 0" );
        }

        public Int32 Count
        {
            get
            {
                var count = _data.Count;
                Contract.Ensures( count >= 0, "Contract.Result<int>() >= 0" );

                return count;
            }
        }

        public IEnumerator<DataPoint> GetEnumerator()
        {
            Contract.Ensures( Contract.Result<IEnumerator<DataPoint>>() != null, "Contract.Result<IEnumerator<T>>() != null" );

            foreach( DataPoint item in _data )
            {
                yield return item;
            }
        }

        public void Add( DataPoint item )
        {
            int oldCount = ( (ICollection<DataPoint>)this ).Count;
            _data.Add( item );
            Contract.Ensures( ( (ICollection<DataPoint>)this ).Count >= oldCount, "this.Count >= Contract.OldValue(this.Count)" );
        }

        public Boolean Contains( DataPoint item )
        {
            Boolean contains = _data.Contains( item );
            Contract.Ensures( !contains || ( (ICollection<DataPoint>)this ).Count > 0, "!Contract.Result<bool>() || this.Count > 0" );

            return contains;
        }

        /// <summary>
        /// The checks reject a null array, a negative index, or too little room from arrayIndex to
        /// the end, before anything is copied.
        /// </summary>
        public void CopyTo( DataPoint[] array, Int32 arrayIndex )
        {
            if (array == null) throw new ArgumentNullException("array");
            if (arrayIndex < 0) throw new ArgumentOutOfRangeException("arrayIndex >= 0");
            if (arrayIndex > array.Length - ( (ICollection<DataPoint>)this ).Count) throw new ArgumentException("arrayIndex <= array.Length - this.Count");

            _data.CopyTo( array, arrayIndex );
        }

        public Boolean IsReadOnly
        {
            // This is a always used in a mutating mode, so we will never be Read Only
            get { return false; }
        }

        public Boolean Remove( DataPoint item )
        {
            int oldCount = ( (ICollection<DataPoint>)this ).Count;
            int old2ndCount = ( (ICollection<DataPoint>)this ).Count - 1;
            Boolean removed = _data.Remove( item );
            Contract.Ensures( ( (ICollection<DataPoint>)this ).Count <= oldCount, "this.Count <= Contract.OldValue(this.Count)" );
            Contract.Ensures( !removed || !( ( (ICollection<DataPoint>)this ).Count < old2ndCount ), "!Contract.Result<bool>() || this.Count >= Contract.OldValue(this.Count - 1)" );

            return removed;
        }

        #endregion
    }
}
