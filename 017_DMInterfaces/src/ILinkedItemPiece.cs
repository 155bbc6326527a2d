namespace DMInterfaces
{
    /// <summary>
    /// Defines an interface for Excel cells that have been referenced by
    /// DM applications in workbooks. 
    /// </summary>
    public interface ILinkedItemPiece : ICreatorAwareContent, ICommentExportable
    {
        /// <summary>
        /// Gets the name of the class type for ILinkedItemPiece implementor.
        /// </summary>
        string LinkClass { get; }

        /// <summary>
        /// Gets the display name of the ILinkedItemPiece.
        /// </summary>
        string FullItemText { get; }

        /// <summary>
        /// Gets the read only full name of the source document.
        /// </summary>
        string SourceFileName { get; }

        /// <summary>
        /// Gets the read only saved full name of the source document.
        /// </summary>
        string SourceFileFullName { get; }

        /// <summary>
        /// Gets the generic text recognize by DM apps describing the type of source document.
        /// </summary>
        string SourceContext { get; }

        /// <summary>
        /// Gets the timestamp of when the ILinkedItemPiece was created. 
        /// </summary>
        string Created { get; }

        /// <summary>
        /// Gets the timestamp of when the ILinkedItemPiece was updated.
        /// </summary>
        string Updated { get; }

        /// <summary>
        /// These members describe the linked Excel cell, matching those on IExcelCellInfo.
        /// </summary>
        string SheetName { get; }
        string CellAddress { get; }
        string CellCol { get; }
        string CellRow { get; }
        string FullAddress { get; }
        int PieceStart { get; set; }
        object ParentCell { get; }
        object ParentLinkedItem { get; }
        bool IsCommentOrContext { get; }
        ICommentController CommentController { get; }
    }
}
