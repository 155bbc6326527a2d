/*
 * Immutable topic value that holds either data or an error type, with value equality that topics
 * use to skip redundant change events.
 */
namespace RtdServer
{
    using System;
    using System.Collections.Generic;

    public class TopicValue<T> : ITopicValue, IEquatable<ITopicValue>, IEquatable<TopicValue<T>>
	{
		private readonly T _data;

		private readonly TopicErrorType _error;

		private readonly bool _hasData;

		/// <summary>
		/// Data values carry Generic as their error, which has no effect while HasData is true.
		/// </summary>
		public TopicValue(T data)
		{
			_data = data;
			_error = TopicErrorType.Generic;
			_hasData = true;
		}

		public TopicValue(TopicErrorType error)
		{
			// Error values carry default(T) as their data.
			_data = default(T);
			_error = error;
			_hasData = false;
		}

		public bool HasData
		{
			get { return _hasData; }
		}

		public object Data
		{
			get { return _data; }
		}

		public TopicErrorType Error
		{
			get { return _error; }
		}

		#region Equality operations

		public T TypedData
		{
			get { return _data; }
		}

		public static bool operator ==(TopicValue<T> v1, TopicValue<T> v2)
		{
			if (ReferenceEquals(v1, v2)) return true;
			if (ReferenceEquals(v1, null) || ReferenceEquals(v2, null)) return false;
			return v1.Equals(v2);
		}

		public static bool operator !=(TopicValue<T> v1, TopicValue<T> v2)
		{
			return !(v1 == v2);
		}

		public bool Equals(TopicValue<T> other)
		{
			return EqualityComparer<T>.Default.Equals(_data, other._data) && _error.Equals(other._error) && _hasData.Equals(other._hasData);
		}

		/// <summary>
		/// Routes through Equals(object), so a value with a different T never compares equal.
		/// </summary>
		public bool Equals(ITopicValue other)
		{
			return Equals((object)other);
		}

		public override bool Equals(object obj)
		{
			if (ReferenceEquals(null, obj)) return false;
			return obj is TopicValue<T> && Equals((TopicValue<T>)obj);
		}

		/// <summary>
		/// Combines the same three fields that Equals compares, using the 397 multiplier.
		/// </summary>
		public override int GetHashCode()
		{
			return ((EqualityComparer<T>.Default.GetHashCode(_data) * 397) ^ _error.GetHashCode()) * 397 ^ _hasData.GetHashCode();
		}

		#endregion

		/// <summary>
		/// Shows the error name when there is no data.
		/// </summary>
		public override string ToString()
		{
			return !_hasData ? _error.ToString() : _data.ToString();
		}
    }
}
