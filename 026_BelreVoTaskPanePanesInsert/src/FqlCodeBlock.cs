using System.Collections.Generic;
using System.Text;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// One FQL code of the workspace text as FqlCodeParser finds it: its name, its parentheses,
    /// an attribute after a dot (CODE(...).ATTRIBUTE) and, for a %-code, the extra arguments that
    /// follow it. Each position is the character itself (an end is the last character, not the
    /// one after it); the codes inside its parentheses are its children.
    /// </summary>
    public class FqlCodeBlock
    {
        public FqlCodeBlock()
        {
            Children = new List<FqlCodeBlock>();
        }

        public TextPointer NameStart { get; set; }
        public TextPointer NameEnd { get; set; }
        public TextPointer ParenthesisStart { get; set; }
        public TextPointer ParenthesisEnd { get; set; }
        public TextPointer AttributeStart { get; set; }
        public TextPointer AttributeEnd { get; set; }
        public TextPointer ExtraArgumentsAfterParenthesisStart { get; set; }
        public TextPointer ExtraArgumentsAfterParenthesisEnd { get; set; }

        public List<FqlCodeBlock> Children { get; private set; }

        /// <summary>Set by FqlCodeBlockValidator: the name is a code the formula service knows.</summary>
        public bool ValidFqlCode { get; set; }

        /// <summary>Set by FqlCodeBlockValidator: the name is called like a code but is none.</summary>
        public bool InvalidFqlCode { get; set; }

        public bool IsFqlCode => ValidFqlCode;

        public bool HasName => NameStart != null && NameEnd != null;
        public bool HasParenthesis => ParenthesisStart != null && ParenthesisEnd != null;
        public bool HasAttribute => AttributeStart != null && AttributeEnd != null;
        public bool HasExtraArgumentsAfterParenthesis => ExtraArgumentsAfterParenthesisStart != null;

        public TextPointer Start => HasName ? NameStart : ParenthesisStart;

        public TextPointer End
        {
            get
            {
                if (HasExtraArgumentsAfterParenthesis)
                {
                    return ExtraArgumentsAfterParenthesisEnd.GetPositionAtOffset(-1, LogicalDirection.Forward);
                }
                if (HasAttribute)
                {
                    return AttributeEnd;
                }
                return HasParenthesis ? ParenthesisEnd : NameEnd;
            }
        }

        public TextRange NameRange => HasName ? Through(NameStart, NameEnd) : null;
        public TextRange ParenthesisOpenRange => HasParenthesis ? Through(ParenthesisStart, ParenthesisStart) : null;
        public TextRange ParenthesisCloseRange => HasParenthesis ? Through(ParenthesisEnd, ParenthesisEnd) : null;
        public TextRange AttributeRange => HasAttribute ? Through(AttributeStart, AttributeEnd) : null;
        public TextRange FullRange => Through(Start, End);

        /// <summary>The text between the parentheses; the name when there are none.</summary>
        public TextRange ContentsRange => HasParenthesis
            ? new TextRange(ParenthesisStart.GetPositionAtOffset(1, LogicalDirection.Forward), ParenthesisEnd)
            : NameRange;

        public string Name => HasName ? NameRange.Text : "";

        public string FullText => FullRange.Text;

        /// <summary>
        /// The first occurrence of the text in the code, or the whole code when it is not there.
        /// </summary>
        public TextRange FindText(string text)
        {
            TextRange full = FullRange;
            int index = string.IsNullOrEmpty(text) ? -1 : full.Text.IndexOf(text, System.StringComparison.Ordinal);
            if (index < 0)
            {
                return full;
            }

            TextPointer start = full.Start;
            for (int i = 0; i < index; i++)
            {
                start = start.GetPositionAtOffset(1, LogicalDirection.Forward);
            }
            TextPointer end = start;
            for (int i = 0; i < text.Length; i++)
            {
                end = end.GetPositionAtOffset(1, LogicalDirection.Forward);
            }
            return new TextRange(start, end);
        }

        /// <summary>
        /// The arguments between the parentheses, split at the commas that are outside nested
        /// parentheses and quotes; none without parentheses.
        /// </summary>
        public List<string> ConvertToArgumentArray()
        {
            var arguments = new List<string>();
            if (!HasParenthesis)
            {
                return arguments;
            }

            var current = new StringBuilder();
            int depth = 0;
            char quote = '\0';
            foreach (char c in ContentsRange.Text)
            {
                if (quote != '\0')
                {
                    if (c == quote)
                    {
                        quote = '\0';
                    }
                }
                else if (c == '"' || c == '\'')
                {
                    quote = c;
                }
                else if (c == '(')
                {
                    depth++;
                }
                else if (c == ')')
                {
                    depth--;
                }
                else if (c == ',' && depth == 0)
                {
                    arguments.Add(current.ToString().Trim());
                    current.Clear();
                    continue;
                }
                current.Append(c);
            }
            arguments.Add(current.ToString().Trim());
            return arguments;
        }

        private static TextRange Through(TextPointer first, TextPointer last)
        {
            return new TextRange(first, last.GetPositionAtOffset(1, LogicalDirection.Forward) ?? last);
        }
    }
}
