/*
 * Scans text character by character for code names, their parenthesised arguments and dotted
 * attributes, and records each as an FqlCodeBlock in both a flat CodeList and a nested CodeTree
 * inside an FqlCodeGroup. A plain string is first wrapped in a WPF Paragraph, so both entry points
 * walk TextPointer positions with the same scanner. ParseTextRange keeps three pieces of state: a
 * stack of blocks whose '(' is still open, a stack of open quote tokens that hides quoted text,
 * and a pending name run that closes at the next non-name character. AddCode attaches each new
 * block to the innermost open block or to the root. After scanning, adjacent Select and Formula
 * siblings are merged into one block at every level of the tree.
 */
using System;
using System.Collections.Generic;
using System.Windows.Documents;
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class FqlCodeParser
    {
        public FqlCodeParser()
        {
            // By default a doubled double quote is read as one quote token, as Excel does inside
            // string literals; callers can change this before parsing.
            IsExcelEscaped = true;
        }

        public FqlCodeGroup ParseFqlCode(string text)
        {
            // Wrapping the string in a paragraph gives it TextPointer positions, so strings and
            // document ranges share one scanner.
            var p = new Paragraph();
            p.Inlines.Add(text);
            return ParseFqlCode(new TextRange(p.ContentStart, p.ContentEnd));
        }

        public FqlCodeGroup ParseFqlCode(TextRange textRange)
        {
            // Scanning must finish before merging, because the merge walks the finished CodeTree
            // and also removes merged blocks from the flat CodeList.
            ParseTextRange(textRange, out var contents);
            ProcessCodeListForSelectFormula(contents.CodeTree, contents);
            return contents;
        }

        public bool IsExcelEscaped { get; set; }

        private static bool ValidCodeNameCharacter(char c, bool isFirst)
        {
            // Name characters are ASCII letters, digits and underscore; '%' counts only as a run's
            // first character, so "%Code" is one name but "a%b" splits into "a" and "b".
            if (c >= 'A' && c <= 'Z' || c >= 'a' && c <= 'z' || c >= '0' && c <= '9' || c == '_')
            {
                return true;
            }

            if (isFirst && c == '%')
            {
                return true;
            }

            return false;
        }

        private void ParseTextRange(TextRange textRange, out FqlCodeGroup contents)
        {
            contents = new FqlCodeGroup();

            // Blocks whose '(' is still open, innermost on top; new blocks become children of the
            // top one.
            var blocks = new Stack<FqlCodeBlock>();

            // nameStart marks where the pending run began and nameEnd follows the current
            // position; both are cleared when a non-name character outside quotes closes the run.
            TextPointer nameStart = null;
            TextPointer nameEnd = null;
            // The block that a following '(', '.' or space may attach to; most other delimiters
            // clear it, so in "Sum (x)" Sum gets no parentheses.
            FqlCodeBlock prevBlock = null;
            // Open quote tokens, innermost on top: a single quote, a double quote, or a doubled
            // double quote; while any is open, characters are not scanned for names.
            var quoteStack = new Stack<string>();
            var attributeParsing = false;
            var lastChar = "";
            var navigator = textRange.Start;
            var isFirst = true;

            for (; !(navigator == null) && navigator.CompareTo(textRange.End) != 0;
                  navigator = navigator.GetPositionAtOffset(1, LogicalDirection.Forward))
            {
                var c = new TextRange(navigator, navigator.GetPositionAtOffset(1, LogicalDirection.Forward)).Text;
                // Assigned only on the first pass, so it holds the range's first character, and
                // the space rule further down fires only for text that starts with '%'.
                if (lastChar == "")
                {
                    lastChar = c;
                }

                // The scan ends at the first one-position slice that does not yield exactly one
                // character.
                if (c.Length != 1)
                {
                    break;
                }

                // The first character after a reset starts a new pending run and is the only place
                // where '%' is accepted.
                if (nameStart == null)
                {
                    nameStart = navigator;
                    nameEnd = nameStart;
                    isFirst = true;
                }
                else
                {
                    nameEnd = navigator;
                    isFirst = false;
                }

                if (c == "\"" || c == "'")
                {
                    var specialC = c; //handles 2+ quote codes
                    if (IsExcelEscaped)
                    {
                        // The lookahead happens only when no plain double quote is innermost. For
                        // example, outside quotes, ""abc"" pushes a doubled-quote token at the
                        // first pair, skips abc, and pops it at the second pair, with the
                        // navigator stepping over each second quote.
                        if (!(quoteStack.Count > 0 && quoteStack.Peek() == "\""))
                        {
                            var quoteAfterPositionAtOffsetPropSingle = new TextRange(
                                                                                     navigator.GetPositionAtOffset(1,
                                                                                          LogicalDirection.Forward),
                                                                                     navigator.GetPositionAtOffset(2,
                                                                                          LogicalDirection.Forward)
                                                                                    ).Text;
                            if (specialC == "\"" && quoteAfterPositionAtOffsetPropSingle == "\"")
                            {
                                specialC = "\"\"";
                                navigator = navigator.GetPositionAtOffset(1, LogicalDirection.Forward);
                            }
                        }
                    }

                    // A quote matching the innermost token closes it; one already open further out
                    // is neither pushed again nor popped, so a ' inside "" nests.
                    if (quoteStack.Count > 0 && quoteStack.Peek() == specialC)
                    {
                        quoteStack.Pop();
                    }
                    else if (!quoteStack.Contains(specialC))
                    {
                        quoteStack.Push(specialC);
                    }

                    // A quote that empties the stack is not treated as a delimiter, so it neither
                    // closes the pending run nor touches prevBlock.
                    if (quoteStack.Count == 0)
                    {
                        continue;
                    }
                }

                if (quoteStack.Count <= 0)
                {
                    // Any non-name character ends the pending run; because isFirst is false here,
                    // a '%' after a name character is also a delimiter.
                    if (!ValidCodeNameCharacter(c[0], isFirst))
                    {
                        if (nameStart != null && nameEnd != null)
                        {
                            // After a '.', the run is the attribute name, and AttributeEnd is set
                            // to the position before its last character, the same convention
                            // NameEnd uses.
                            if (attributeParsing && prevBlock != null)
                            {
                                prevBlock.AttributeEnd = nameEnd.GetPositionAtOffset(-1, LogicalDirection.Forward);
                                attributeParsing = false;
                            }
                            else if (nameStart != nameEnd)
                            {
                                // The run can begin at an opening quote that was skipped, as in
                                // "x"Foo(, so FindCodeStart trims it to the contiguous name
                                // characters just before the delimiter; if there are none, no
                                // block is made.
                                var functionStart = FindCodeStart(nameStart, nameEnd);
                                if (functionStart != nameEnd)
                                {
                                    prevBlock = new FqlCodeBlock
                                    {
                                        NameStart = functionStart,
                                        NameEnd = nameEnd.GetPositionAtOffset(-1, LogicalDirection.Forward)
                                    };
                                    AddCode(prevBlock, blocks, contents);
                                }
                            }

                            nameStart = null;
                            nameEnd = null;
                        }

                        if (c == "(")
                        {
                            // A name directly before '(' takes the parenthesis and becomes the
                            // open block; otherwise, as in "(a+b)" or "Foo(x)(y)", an unnamed
                            // block holds the group.
                            if (prevBlock != null && !prevBlock.HasParenthesis)
                            {
                                var top = prevBlock;
                                // A block that already has trailing extra arguments keeps its
                                // recorded span, but it is still pushed so the matching ')' pops
                                // it.
                                if (!prevBlock.HasExtraArgumentsAfterParenthesis)
                                {
                                    top.ParenthesisStart = navigator;
                                }

                                blocks.Push(top);
                            }
                            else
                            {
                                var barebonesFunc = new FqlCodeBlock();
                                barebonesFunc.ParenthesisStart = navigator;
                                AddCode(barebonesFunc, blocks, contents);
                                blocks.Push(barebonesFunc);
                            }

                            prevBlock = null;
                        }
                        else if (c == ")")
                        {
                            // Each ')' closes the innermost open block, which stays in prevBlock
                            // so a following '.' can give it an attribute; a ')' with nothing open
                            // is recorded as a mismatch.
                            if (blocks.Count > 0)
                            {
                                var top = blocks.Pop();
                                if (!top.HasExtraArgumentsAfterParenthesis)
                                {
                                    top.ParenthesisEnd = navigator;
                                }

                                prevBlock = top;
                            }
                            else
                            {
                                contents.Mismatches.Add(navigator);
                            }
                        } //attribute
                        else if (c == ".")
                        {
                            // Only the first '.' after a block starts an attribute; the name that
                            // follows is closed by the next delimiter or by the end of the range.
                            if (prevBlock != null && !prevBlock.HasExtraArgumentsAfterParenthesis)
                            {
                                var top = prevBlock;
                                if (top.AttributeStart == null)
                                {
                                    top.AttributeStart = navigator;
                                    attributeParsing = true;
                                }
                            }
                        } //handle non-code representation specially
                        else if (c == " " &&
                                 lastChar == "%" &&
                                 blocks.Count == 0)
                        {
                            try
                            {
                                // In text starting with '%', a top-level space after a block marks
                                // everything from that space to the range end as the block's extra
                                // arguments; for "%Code a b", block %Code gets the span starting
                                // at the space before a.
                                if (navigator != null &&
                                    navigator.CompareTo(textRange.End) != 0 &&
                                    prevBlock != null &&
                                    !prevBlock.HasExtraArgumentsAfterParenthesis)
                                {
                                    prevBlock.ExtraArgumentsAfterParenthesisStart = navigator;
                                    prevBlock.ExtraArgumentsAfterParenthesisEnd = textRange.End;
                                }
                            }
                            catch (Exception e)
                            {
                                // A failure while recording the span is logged and scanning
                                // continues.
                                TPLogger.Error(e, "t:\\source\\taskpane\\Panes\\Insert\\FqlCodeParser.cs", 225,
                                               "ParseTextRange");
                            }
                        }
                        else
                        {
                            // Any other delimiter, such as a comma, an operator or an ordinary
                            // space, detaches prevBlock so that a later '(' or '.' starts fresh.
                            prevBlock = null;
                        }
                    }

                    // A run ending at the last character has no delimiter to close it, so it is
                    // closed here, with the current position (before that last character) as its
                    // end. A delimiter would already have cleared nameStart.
                    if (navigator.GetPositionAtOffset(1, LogicalDirection.Forward).CompareTo(textRange.End) == 0 &&
                        nameStart != null && nameEnd != null)
                    {
                        if (attributeParsing && prevBlock != null)
                        {
                            prevBlock.AttributeEnd = navigator;
                        }
                        else
                        {
                            var functionStart = FindCodeStart(nameStart, nameEnd);
                            AddCode(new FqlCodeBlock { NameStart = functionStart, NameEnd = navigator }, blocks,
                                    contents);
                        }
                    }
                }
            }

            // Blocks still open after the scan never got a ')', so their '(' positions are
            // reported as mismatches.
            foreach (var block in blocks)
            {
                contents.Mismatches.Add(block.ParenthesisStart);
            }
        }

        //requires that codes can only be consecutive
        private static TextPointer FindCodeStart(TextPointer start, TextPointer end)
        {
            // Steps backward from end while the preceding character is a name character, accepting
            // '%' anywhere, and never goes past start; getting end back means no name character
            // precedes it.
            var navigator = end;
            while (navigator.CompareTo(start) > 0)
            {
                var prevPosition = navigator.GetPositionAtOffset(-1, LogicalDirection.Forward);
                if (new TextRange(prevPosition, prevPosition.GetPositionAtOffset(1, LogicalDirection.Forward)).Text
                        .Length != 1 || !ValidCodeNameCharacter(
                                                                new TextRange(prevPosition,
                                                                     prevPosition.GetPositionAtOffset(1,
                                                                          LogicalDirection.Forward)).Text[0], true))
                {
                    break;
                }

                navigator = prevPosition;
            }

            return navigator;
        }

        private static void AddCode(FqlCodeBlock functionRegion, Stack<FqlCodeBlock> codeStack,
                                    FqlCodeGroup contents)
        {
            // Every block goes into the flat CodeList in scan order; where it goes in the tree
            // depends on whether a '(' is still open.
            contents.CodeList.Add(functionRegion);
            if (codeStack.Count > 0)
            {
                codeStack.Peek().Children.Add(functionRegion);
            }
            else
            {
                contents.CodeTree.Add(functionRegion);
            }
        }

        private static void ProcessCodeListForSelectFormula(List<FqlCodeBlock> codeBlocks, FqlCodeGroup top)
        {
            // The bound is re-read on each pass because merging shortens the list; an empty list
            // gives -1 and skips the loop.
            for (var i = 0; i < codeBlocks.Count - 1; i++)
            {
                // For example, siblings Select and Formula, in any letter case, become one block
                // whose name spans both, and the Formula block is removed from the sibling list
                // and the flat CodeList.
                if (string.Compare(codeBlocks[i].FullText, "Select", StringComparison.OrdinalIgnoreCase) == 0 &&
                    string.Compare(codeBlocks[i + 1].FullText, "Formula", StringComparison.OrdinalIgnoreCase) == 0)
                {
                    codeBlocks[i].NameEnd = codeBlocks[i + 1].NameEnd;
                    var rmMe = codeBlocks[i + 1];
                    codeBlocks.Remove(rmMe);
                    top.CodeList.Remove(rmMe);
                }
            }

            // Children are merged the same way, depth first.
            foreach (var block in codeBlocks)
            {
                ProcessCodeListForSelectFormula(block.Children, top);
            }
        }
    }
}
