/*
 * Gives one forward-only readable stream over byte chunks that arrive separately, kept in a list
 * that both Add and Read lock. The pair _chunk and _offset marks the next unread byte, and Read
 * moves it forward across chunk boundaries. Seeking, writing and setting Position throw
 * NotSupportedException.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// A read-only stream over the chunks of a streamed response, read in the order they were
	/// added; a chunk added while reading is read after the ones before it.
	/// </summary>
	internal class MultiStreams : Stream
	{
		private readonly List<byte[]> _chunks = new List<byte[]>();
		private int _chunk;
		/// <summary>
		/// The index into the chunk named by _chunk; it goes back to 0 each time Read moves on to
		/// the next chunk.
		/// </summary>
		private int _offset;
		private long _position;

		public void Add(byte[] chunk)
		{
			lock (_chunks)
			{
				// A null chunk is stored as an empty one, which Read skips at once because its
				// offset 0 already equals its length.
				_chunks.Add(chunk ?? new byte[0]);
			}
		}

		public override int Read(byte[] buffer, int offset, int count)
		{
			var read = 0;
			lock (_chunks)
			{
				// Stops when count bytes are copied or every added chunk is used up, so the call
				// can return fewer bytes than asked, or 0.
				while (read < count && _chunk < _chunks.Count)
				{
					var current = _chunks[_chunk];
					// For example, with count 10, nothing read yet and a 4-byte chunk at offset 1,
					// this copies 3 bytes and then moves to the next chunk.
					var n = Math.Min(count - read, current.Length - _offset);
					Array.Copy(current, _offset, buffer, offset + read, n);
					read += n;
					_offset += n;
					if (_offset == current.Length)
					{
						_chunk++;
						_offset = 0;
					}
				}
			}
			_position += read;
			return read;
		}

		public override bool CanRead => true;
		public override bool CanSeek => false;
		public override bool CanWrite => false;

		public override long Length
		{
			get
			{
				lock (_chunks)
				{
					long length = 0;
					foreach (var chunk in _chunks)
						length += chunk.Length;
					return length;
				}
			}
		}

		public override long Position
		{
			get { return _position; }
			set { throw new NotSupportedException(); }
		}

		public override void Flush()
		{
		}

		public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
		public override void SetLength(long value) => throw new NotSupportedException();
		public override void Write(byte[] buffer, int offset, int count) => throw new NotSupportedException();
	}
}
