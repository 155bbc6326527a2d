using System;
using System.IO;
using System.Linq;
using System.Text;

namespace RMSContribution
{
	/// <summary>
	/// What was dropped on the editor: real files (FileDrop, their paths) or a file dragged out of
	/// another program (a mail's attachment: its name in FileGroupDescriptorW, its bytes in
	/// FileContents), which the editor writes to a file of its own.
	/// </summary>
	internal class DroppedObject : IDisposable
	{
		private const string FileGroupDescriptor = "FileGroupDescriptorW";
		private const string FileContents = "FileContents";
		// FILEGROUPDESCRIPTORW: the count, then one FILEDESCRIPTORW of 592 bytes per file, whose
		// name (260 UTF-16 characters) starts at byte 72.
		private const int DescriptorSize = 592;
		private const int NameOffset = 72;

		private readonly Func<string, bool> hasFormat;
		private readonly Func<string, object> getData;
		private MemoryStream[] streams;

		public DroppedObject(System.Windows.Forms.IDataObject data)
		{
			hasFormat = format => data.GetDataPresent(format);
			getData = format => data.GetData(format);
		}

		public DroppedObject(System.Windows.IDataObject data)
		{
			hasFormat = format => data.GetDataPresent(format);
			getData = format => data.GetData(format);
		}

		public bool IsRealFiles()
		{
			return hasFormat(System.Windows.Forms.DataFormats.FileDrop);
		}

		/// <summary>
		/// The dropped files' paths, or the names of the dragged-out files (as many as come with
		/// their contents).
		/// </summary>
		public string[] GetFileNames()
		{
			if (IsRealFiles())
			{
				return (string[])getData(System.Windows.Forms.DataFormats.FileDrop);
			}
			MemoryStream descriptor = getData(FileGroupDescriptor) as MemoryStream;
			if (descriptor == null)
			{
				return new string[0];
			}
			byte[] bytes = descriptor.ToArray();
			int count = Math.Min(BitConverter.ToInt32(bytes, 0), GetMemoryStreams().Length);
			return Enumerable.Range(0, count)
				.Select(i => Encoding.Unicode.GetString(bytes, 4 + i * DescriptorSize + NameOffset, 520).Split('\0')[0])
				.ToArray();
		}

		/// <summary>
		/// The contents of the dragged-out files; the data object hands over the first one.
		/// </summary>
		public MemoryStream[] GetMemoryStreams()
		{
			if (streams == null)
			{
				MemoryStream contents = getData(FileContents) as MemoryStream;
				streams = contents == null ? new MemoryStream[0] : new[] { contents };
			}
			return streams;
		}

		public void Dispose()
		{
			if (streams != null)
			{
				foreach (MemoryStream stream in streams)
				{
					stream.Dispose();
				}
			}
		}
	}
}
