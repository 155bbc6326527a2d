using Microsoft.Office.Interop.Excel;
using Newtonsoft.Json;
using System.Collections.Generic;
using Comment = BelreVo.Utilities.Office.OiRemote.Excel.Models.WorkbookObjects.Comment;

namespace BelreVo.Utilities.Office.OiRemote.Excel.Models
{
    /// <summary>
    /// Generic comment results class
    /// </summary>
    public class CommentResults
    {
        /// <summary>
        /// Gets a value indicating whether if the command succeeded
        /// </summary>
        [JsonProperty(PropertyName = "success")]
        public bool Success { get; }

        /// <summary>
        /// Gets an error message of what went wrong
        /// </summary>
        [JsonProperty(PropertyName = "error", NullValueHandling = NullValueHandling.Ignore)]
        public string Error { get; }

        /// <summary>
        /// Initializes a new instance of CommentResults class
        /// </summary>
        public CommentResults()
        {
            // The default constructor means success with no error key in the JSON.
            Success = true;
            Error = null;
        }

        /// <summary>
        /// Initializes a new instance of CommentResults class
        /// </summary>
        /// <param name="error">Failure message</param>
        public CommentResults(string error)
        {
            // A string argument always marks failure, regardless of its content.
            Success = false;
            Error = error;
        }

        /// <summary>
        /// Initializes a new instance of CommentResults class
        /// </summary>
        /// <param name="success">True if the call succeeded</param>
        /// <param name="error">Error message</param>
        public CommentResults(bool success, string error = null)
        {
            // This constructor lets the caller set success and error independently. Success with
            // an error message, or failure without one, is not prevented.
            Success = success;
            Error = error;
        }
    }

    /// <summary>
    /// Result object for Set Comment
    /// </summary>
    public class SetCommentResult : CommentResults
    {
        /// <summary>
        /// Initializes a new instance of SetCommentResult class
        /// </summary>
        public SetCommentResult() : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of SetCommentResult class
        /// </summary>
        /// <param name="error">Failure message</param>
        public SetCommentResult(string error) : base(error)
        {
        }

        /// <summary>
        /// Initializes a new instance of SetCommentResult class
        /// </summary>
        /// <param name="success">True if the call succeeded</param>
        /// <param name="error">Error message</param>
        public SetCommentResult(bool success, string error = null) : base(success, error)
        {
        }
    }

    /// <summary>
    /// Result object for Delete Comment
    /// </summary>
    public class DeleteCommentResult : CommentResults
    {
        /// <summary>
        /// Initializes a new instance of DeleteCommentResult class
        /// </summary>
        public DeleteCommentResult() : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of DeleteCommentResult class
        /// </summary>
        /// <param name="error">Failure message</param>
        public DeleteCommentResult(string error) : base(error)
        {
        }

        /// <summary>
        /// Initializes a new instance of DeleteCommentResult class
        /// </summary>
        /// <param name="success">True if the call succeeded</param>
        /// <param name="error">Error message</param>
        public DeleteCommentResult(bool success, string error = null) : base(success, error)
        {
        }
    }

    /// <summary>
    /// Result object for Get Comment
    /// </summary>
    public class GetCommentResult : CommentResults
    {
        /// <summary>
        /// Gets the comment's content returned
        /// </summary>
        [JsonProperty(PropertyName = "content", NullValueHandling = NullValueHandling.Ignore)]
        public List<Comment> Content { get; }

        /// <summary>
        /// Initializes a new instance of GetCommentResult class
        /// </summary>
        public GetCommentResult() : base()
        {
        }

        /// <summary>
        /// Initializes a new instance of GetCommentResult class
        /// </summary>
        /// <param name="range">Comment's range</param>
        public GetCommentResult(Range range = null) : base(true, null)
        {
            // Passing a null range gives a successful result with Content left null. The ignore
            // setting then omits the "content" key rather than sending an empty list.
            if (range != null)
            {
                // A non-null range always yields exactly one Comment entry.
                Content = new List<Comment>() { new Comment(range) };
            }
        }

        /// <summary>
        /// Initializes a new instance of GetCommentResult class
        /// </summary>
        /// <param name="comments">Comments</param>
        public GetCommentResult(List<Comment> comments) : base(true, null)
        {
            // A null list leaves Content null and omits "content" from the JSON. An empty list is
            // kept and serializes as [].
            if (comments != null)
            {
                Content = comments;
            }
        }

        /// <summary>
        /// Initializes a new instance of GetCommentResult class
        /// </summary>
        /// <param name="success">True if the call succeeded</param>
        /// <param name="error">Error message</param>
        public GetCommentResult(bool success, string error = null) : base(success, error)
        {
            // Content is set explicitly to null so that results built through this constructor
            // never carry a "content" key.
            Content = null;
        }
    }

    /// <summary>
    /// Options for getting all comments from specific worksheet
    /// </summary>
    public class GetAllCommentOptions
    {
        /// <summary>
        /// Optional workbook name.
        /// </summary>
        public string WorkbookName;

        /// <summary>
        /// Optional worksheet names. If left unspecified the worksheets that are currently activated will be used.
        /// </summary>
        public List<string> WorksheetNames;
    }

    /// <summary>
    /// Options for getting all notes from specific worksheet
    /// </summary>
    public class GetAllNoteOptions
    {
        /// <summary>
        /// Optional workbook name.
        /// </summary>
        public string WorkbookName;

        /// <summary>
        /// Optional worksheet names. If left unspecified the worksheets that are currently activated will be used.
        /// </summary>
        public List<string> WorksheetNames;
    }
}
