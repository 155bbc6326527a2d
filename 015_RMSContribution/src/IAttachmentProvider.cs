using RMSContribution;

namespace RMSContribution
{
    /// <summary>
    /// Completion callback with no arguments, so it cannot report success or failure. Callers must
    /// check the attachment itself afterwards.
    /// </summary>
    public delegate void RetrieveComplete();

    /// <summary>
    /// Storage for a contribution's attachments, kept under a temp directory tied to the
    /// contribution id. RetrieveAsync reports completion only through its callback.
    /// </summary>
    public interface IAttachmentProvider
    {
        ///   Gets the temp directory for the contribution api, this directory maps
        ///   to the contribution id passed in
        string GetTempDir();

        /// Add attachment
        void Add(Attachment attachment, bool copyToTempDir);

        /// Retrieve attachment
        void RetrieveAsync(Attachment attachment, RetrieveComplete retrieveComplete);

        /// Remove attachment
        void Remove(Attachment attachment);
    }
}
