/*
 * Declares splitting a WPF text range into prefix, query portion, suffix and hidden sub-ranges,
 * with a success flag.
 */
using System.Collections.Generic;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert
{
	public interface ICodeParser
	{
		bool ParseTextRange(TextRange textRange, out TextRange eqFdsPrefix, out TextRange fqlPortion, out TextRange eqFdsSuffix, out List<TextRange> hiddenPortions);
	}
}
