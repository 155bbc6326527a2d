using BelreVo.SDM.WPF.ViewModels;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// Provides <see cref="TextSelection"/> highlighting and unhighlighting functionality.
    /// </summary>
    public interface ITextHighlighter
    {
        /// <summary>
        /// Highights a <see cref="TextSelection"/>, at a particular index.
        /// </summary>
        /// <param name="selection">The <see cref="TextSelection"/> to highlight.</param>
        /// <returns>The integer result of the highlight operation.</returns>
        int HighlightTextExtent(TextSelection selection);

        /// <summary>
        /// Unhightlights a <see cref="TextSelection"/>, at a particular index.
        /// </summary>
        /// <param name="selection">The <see cref="TextSelection"/> to unhighlight.</param>
        /// <returns>True if the unhighlight operation succeeded; false in any other case.</returns>
        bool UnhightlightTextExtent(TextSelection selection);
    }
}
