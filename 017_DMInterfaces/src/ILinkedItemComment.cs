using System;

namespace DMInterfaces
{
    /// <summary>
    /// Defines an interface for Excel cells that have been referenced by
    /// DM applications in workbooks. 
    /// </summary>
    public interface ILinkedItemComment : ICreatorAwareContent, ILinkedItemPiece
    {
        /// <summary>
        /// Settable, so edits to the text should be paired with an update of DateModified.
        /// </summary>
        string Content { get; set; }

        /// <summary>
        /// Will contain a Timestamp of when the comment was last modified.
        /// </summary>
        DateTime DateModified { get; set; }

        /// <summary>
        /// When the comment was made; the ticks are the form the comment is stored in.
        /// </summary>
        DateTime DateCreated { get; set; }

        long DateModifiedInTicks { get; set; }

        long DateCreatedInTicks { get; set; }
    }
}
