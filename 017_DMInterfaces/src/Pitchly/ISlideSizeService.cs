using System.Linq;

namespace DMInterfaces.Pitchly
{
    /// <summary>
    /// Description of <see cref="ISlideSizeService"/>.
    /// </summary>
    public interface ISlideSizeService
    {
        /// <summary>
        /// Gets the slide width.
        /// </summary>
        /// <remarks>
        /// This method must be ran from an STA Thread.
        /// </remarks>
        double GetSlideWidth();

        /// <summary>
        /// Gets the slide height
        /// </summary>
        /// <remarks>
        /// This method must be ran from an STA Thread.
        /// </remarks>
        double GetSlideHeight();
    }
}
