using System.Windows.Forms;

namespace BelreVo.SDM.WPF.Model.Interface
{
    /// <summary>
    /// Describes a class that validates key messages (<see cref="Keys"/>) in the context of the active application mode <see cref="ApplicationMode"/>.
    /// </summary>
    /// <seealso cref="KeyManager"/>
    public interface IKeyValidator
    {
        /// <summary>
        /// Determines whether a key press is valid for the active application mode.
        /// </summary>
        /// <param name="keyData">A code that identifies the key that is being pressed.</param>
        /// <returns>True, if the key is a valid for the active application mode, false in any other case.</returns>
        /// <seealso cref="Keys"/>
        /// <seealso cref="KeyManager"/>
        /// <seealso cref="ApplicationMode"/>
        bool IsValidForCurrentMode(Keys keyData);
    }
}
