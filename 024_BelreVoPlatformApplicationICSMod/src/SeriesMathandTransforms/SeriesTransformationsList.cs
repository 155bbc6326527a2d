/*
 * Ordered list of Transformation objects that can be rebuilt from its serialization proxy. It is
 * exposed read-only and changed only through index-based move, insert and delete calls.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics.Contracts;
using BelreVo.Platform.Application.ICS.General;
using BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms.Serialization;

#pragma warning disable 1591

namespace BelreVo.Platform.Application.ICS.Model.SeriesMathandTransforms
{
    public class SeriesTransformationsList : IReadOnlySeriesTransformationsList
    {
        private List<Transformation> _transformations = new List<Transformation>();

        public SeriesTransformationsList()
        {
        }

        public SeriesTransformationsList(SeriesTransformationsListSerializationProxy serielizationProxy)
        {
            Contract.Requires(serielizationProxy != null);
            _transformations = new List<Transformation>();
            _transformations = new List<Transformation>();
            foreach (SeriesTransformationSerializationProxy t in serielizationProxy.Transformations)
            {
                _transformations.Add(new Transformation(t));
            }
        }

        public ReadOnlyCollection<Transformation> Transformations
        {
            get
            {
                // Returns a read-only wrapper over the live list, so later moves, inserts and
                // deletes show through it.
                return _transformations.AsReadOnly();
            }
        }

        public void MoveTranformation(int currentIndex, int newIndex)
        {
            Transformation element = _transformations[currentIndex];
            if (currentIndex < newIndex)
            {
                // When moving forward, inserting before removing means the element lands just
                // before the item that was at newIndex. For example, moving 0 to 2 in [A,B,C,D]
                // gives [A,B,A,C,D] and then [B,A,C,D].
                _transformations.Insert(newIndex, element);
                _transformations.RemoveAt(currentIndex);
            }
            else
            {
                // When moving backward or to the same place, removing first leaves the element
                // exactly at newIndex. For example, moving 3 to 1 in [A,B,C,D] gives [A,D,B,C].
                _transformations.RemoveAt(currentIndex);
                _transformations.Insert(newIndex, element);
            }
        }

        public void InsertTransformation(int index, Transformation transformation)
        {
            Contract.Requires(transformation != null);
            // index may equal Count to append; outside the range 0 to Count, List throws
            // ArgumentOutOfRangeException.
            _transformations.Insert(index, transformation);
        }

        public void DeleteTransformation(int index)
        {
            _transformations.RemoveAt(index);
        }
    }
}
