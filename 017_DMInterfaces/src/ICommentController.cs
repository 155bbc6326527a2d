using System.Collections.ObjectModel;
using System.Linq;

namespace DMInterfaces
{
    /// <summary>
    /// Represents the interface definition for ILinkedItemComment controller functions
    /// </summary>
    public interface ICommentController
    {
        /// <summary>
        /// Observable, so bound views update as comments are added or removed.
        /// </summary>
        ObservableCollection<ILinkedItemComment> Comments { get; }

        /// <summary>
        /// Adds Comments and Context to the CommentController list
        /// </summary>
        /// <param name="content">Comment to add</param>
        /// <returns>Created LinkedItemComment</returns>
        ILinkedItemComment AddComment(string content);

        /// <summary>
        /// Removes Comments and Context from the CommentController list
        /// </summary>
        /// <param name="commentToDelete">Comment to remove</param>
        void DeleteComment(ILinkedItemComment commentToDelete);

        /// <summary>
        /// Persists the current comment list; add and delete act only on the in-memory collection.
        /// </summary>
        void SaveComments();
    }
}
