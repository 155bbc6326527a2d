using System.Collections.Generic;
using System.Linq;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// The FQL codes FqlCodeParser found in a text: every code in text order (CodeList), the
    /// outermost ones with their children (CodeTree), and the parentheses that close nothing or
    /// are never closed (Mismatches).
    /// </summary>
    public class FqlCodeGroup
    {
        public FqlCodeGroup()
        {
            CodeList = new List<FqlCodeBlock>();
            CodeTree = new List<FqlCodeBlock>();
            Mismatches = new List<TextPointer>();
        }

        public List<FqlCodeBlock> CodeList { get; private set; }
        public List<FqlCodeBlock> CodeTree { get; private set; }
        public List<TextPointer> Mismatches { get; private set; }

        /// <summary>The number of codes the formula service knows (see FqlCodeBlockValidator).</summary>
        public int TotalFqlCodes => CodeList.Count(code => code.IsFqlCode);

        /// <summary>
        /// Whether the text is one wrapper code (one of skipOnEditCodes, such as screening) around
        /// the codes to edit, which are then its children.
        /// </summary>
        public bool SkipOuterWrapperFunction(List<string> skipOnEditCodes)
        {
            if (skipOnEditCodes == null || CodeTree.Count != 1 || CodeTree[0].Children.Count == 0)
            {
                return false;
            }

            string name = CodeTree[0].Name;
            return skipOnEditCodes.Any(code => string.Equals(code, name, System.StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// The codes a selected range stands for: the innermost code that holds all of it, else
        /// the outermost codes it touches.
        /// </summary>
        public List<FqlCodeBlock> FindFunctionsInRange(TextRange range)
        {
            TextPointer last = range.End.GetPositionAtOffset(-1, LogicalDirection.Forward) ?? range.End;
            FqlCodeBlock holder = FindHolder(CodeTree, range.Start, last);
            if (holder != null)
            {
                return new List<FqlCodeBlock> { holder };
            }

            return CodeTree.Where(block => block.Start != null &&
                                           block.Start.CompareTo(last) <= 0 &&
                                           block.End.CompareTo(range.Start) >= 0).ToList();
        }

        private static FqlCodeBlock FindHolder(List<FqlCodeBlock> blocks, TextPointer first, TextPointer last)
        {
            foreach (FqlCodeBlock block in blocks)
            {
                if (block.Start != null && block.Start.CompareTo(first) <= 0 && block.End.CompareTo(last) >= 0)
                {
                    return FindHolder(block.Children, first, last) ?? block;
                }
            }
            return null;
        }

        /// <summary>The innermost code whose text holds the position; null when none does.</summary>
        public FqlCodeBlock FindLowestLevelFunction(TextPointer position)
        {
            return FindLowestLevelFunction(CodeTree, position);
        }

        private static FqlCodeBlock FindLowestLevelFunction(List<FqlCodeBlock> blocks, TextPointer position)
        {
            foreach (FqlCodeBlock block in blocks)
            {
                if (block.Start != null && block.Start.CompareTo(position) <= 0 && block.End.CompareTo(position) >= 0)
                {
                    return FindLowestLevelFunction(block.Children, position) ?? block;
                }
            }
            return null;
        }
    }
}
