/*
 * Enumerates a two-dimensional array row by row. Each row is yielded as a new one-dimensional
 * copy, so replacing a slot in a yielded row leaves the array itself unchanged.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace EvtaTra.Models
{
    public class ArrayVisitor<T> : IEnumerable<T[]>
    {
        private T[,] _data;

        public ArrayVisitor(T[,] data)
        {
            _data = data;
        }

        public T[,] Data
        {
            get => _data;
            set => _data = value;
        }

        public IEnumerator<T[]> GetEnumerator()
        {
            // Because this is an iterator, the null check runs on the first MoveNext and not when
            // GetEnumerator is called.
            if (_data == null)
                throw new ArgumentException("Data cannot be null.");

			var length = _data.GetLength(1);
			for (var i = 0; i < _data.GetLength(0); i++)
            {
                var row = new T[length];

                for (var j = 0; j < length; j++)
                {
                    row[j] = _data[i, j];
                }

                yield return row;
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
