using System.Drawing;

namespace BelreVo.Utilities.Office
{
    /// <summary>
    /// Interface that represents the current selection in a given office application.
    /// 
    /// Will be either selection in last active app (This should always reflect the Active Selection in the app the user was last interacting with). 
    /// </summary>
    public interface IActiveObjectSelection
    {
        /// <summary>
        /// Selection contract shared across Office apps. It covers position, highlighting and
        /// comparison.
        /// </summary>
        string Name { get; }
        void Highlight(Color color);
        int Index { get; }
        float Left { get; }
        float Top { get; }
        void UnHighlight();
        ActiveObjectSelectionType Type { get; }
        /// <summary>
        /// Two comparisons are offered: one of the selection and one of the selected object.
        /// </summary>
        bool IsSameAs(IActiveObjectSelection other);
        bool IsSameSelectedObject(IActiveObjectSelection other);
    }
}
