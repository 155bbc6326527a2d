/*
 * Holds the four byte offsets written into a clipboard HTML header: StartHTML, EndHTML,
 * StartFragment and EndFragment. They are set once in the constructor and are read-only
 * afterwards.
 */
using System.Diagnostics.CodeAnalysis;
namespace BelreVo.Platform.Browser
{
	public class ClipboardHtmlFormatOffsets
	{
		public int StartHtmlByteOffset { get; private set; }
		public int StartFragmentByteOffset { get; private set; }
		public int EndFragmentByteOffset { get; private set; }
		public int EndHtmlByteOffset { get; private set; }
		/// <summary>
		/// Takes the end-HTML offset second, ahead of the fragment offsets, so callers must follow
		/// this parameter order rather than the property order.
		/// </summary>
		public ClipboardHtmlFormatOffsets(int startHtmlByteOffset, int endHtmlByteOffset, int startFragmentByteOffset, int endFragmentByteOffset)
		{
			StartHtmlByteOffset = startHtmlByteOffset;
			EndHtmlByteOffset = endHtmlByteOffset;
			StartFragmentByteOffset = startFragmentByteOffset;
			EndFragmentByteOffset = endFragmentByteOffset;
		}
		/// <summary>
		/// Equality is by value: two instances match when all four offsets are equal.
		/// </summary>
		public override bool Equals(object obj)
		{
			ClipboardHtmlFormatOffsets clipboardHtmlFormatOffsets = obj as ClipboardHtmlFormatOffsets;
			return clipboardHtmlFormatOffsets != null && clipboardHtmlFormatOffsets.StartHtmlByteOffset == StartHtmlByteOffset && clipboardHtmlFormatOffsets.EndHtmlByteOffset == EndHtmlByteOffset && clipboardHtmlFormatOffsets.StartFragmentByteOffset == StartFragmentByteOffset && clipboardHtmlFormatOffsets.EndFragmentByteOffset == EndFragmentByteOffset;
		}
	}
}
