using System.Diagnostics.CodeAnalysis;

namespace BelreVo.OiRemote.Features.Options
{
    /// <summary>
    /// Base class for UI configuration options across different service types.
    /// </summary>
    [ExcludeFromCodeCoverage]
    public abstract class UIOptions
    {
        /// <summary>
        /// Gets the type of UI this options instance is configured for (dialog, sidebar, or banner).
        /// </summary>
        public abstract string Type { get; }

        /// <summary>
        /// Gets or sets the title to be displayed for the UI.
        /// </summary>
        public string Title { get; set; }
    }
}
