namespace BelreVo.OiRemote.PrimitiveHandlers.Models.Presentation
{
    /// <summary>
    /// Identifies an open PowerPoint presentation by one of two identifiers.
    /// At least one of <see cref="OpenPresentationId"/> or <see cref="FullName"/> must be non-null.
    /// </summary>
    public class PresentationRef
    {
        /// <summary>
        /// Optional. The active clone identifier of the open presentation.
        /// </summary>
        public string OpenPresentationId { get; set; }

        /// <summary>
        /// Optional. The full OS path of the presentation file.
        /// </summary>
        public string FullName { get; set; }

        /// <summary>
        /// Initializes a new <see cref="PresentationRef"/> using the specified open clone
        /// identifier and/or file path.
        /// </summary>
        /// <param name="openPresentationId">The active clone identifier, or null to omit it.</param>
        /// <param name="fullName">The full OS path of the presentation file, or null to omit it.</param>
        /// <exception cref="System.ArgumentException">
        /// Thrown when both <paramref name="openPresentationId"/> and <paramref name="fullName"/> are null.
        /// </exception>
        public PresentationRef(string openPresentationId, string fullName)
        {
            // Only the case where both are null is rejected, so empty strings pass. The public
            // setters can later clear both values, because the check runs only here.
            if (openPresentationId == null && fullName == null)
            {
                throw new System.ArgumentException("OpenPresentationId and FullName cannot both be null");
            }

            // Newtonsoft.Json has to build this type through this constructor, since there is no
            // parameterless one. A payload with neither field therefore fails during
            // deserialization.
            OpenPresentationId = openPresentationId;
            FullName = fullName;
        }
    }
}
