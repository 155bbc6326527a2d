using System.Collections.Generic;
using System.Windows.Documents;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// What is selected in a formula editor: the text range and the FQL codes it touches.
    /// </summary>
    public class FormulaSelection
    {
        public FormulaSelection()
        {
            FqlCodeBlocks = new List<FqlCodeBlock>();
        }

        public TextRange Range { get; set; }

        public List<FqlCodeBlock> FqlCodeBlocks { get; private set; }

        public void UpdateSelection(TextRange selection, List<FqlCodeBlock> fqlCodeBlocks)
        {
            Range = selection == null ? null : new TextRange(selection.Start, selection.End);
            FqlCodeBlocks = fqlCodeBlocks ?? new List<FqlCodeBlock>();
        }

        public string Text => Range?.Text ?? "";

        public bool HasText => Range != null && !Range.IsEmpty;

        /// <summary>A caret without a selected text.</summary>
        public bool HasSinglePosition => Range != null && Range.IsEmpty;

        public bool HasCodes => FqlCodeBlocks.Count > 0;

        public int CodeCount => FqlCodeBlocks.Count;

        public bool IsSingleCode => FqlCodeBlocks.Count == 1;

        /// <summary>Whether the one selected code is the placeholder still to be replaced.</summary>
        public bool IsPrompt => IsSingleCode && FqlCodeBlocks[0].FullText == ViewModels.FormulaWorkspaceViewModel.PlaceholderCode;

        public FqlCodeBlock GetCode(int index) => FqlCodeBlocks[index];

        public FqlCodeBlock GetSingleCode() => IsSingleCode ? FqlCodeBlocks[0] : null;

        /// <summary>Whether exactly the name of the one selected code is selected.</summary>
        public bool IsSingleCodeNameSelected
        {
            get
            {
                FqlCodeBlock code = GetSingleCode();
                return code != null && code.HasName && HasText &&
                       Range.Start.CompareTo(code.NameRange.Start) == 0 &&
                       Range.End.CompareTo(code.NameRange.End) == 0;
            }
        }
    }
}
