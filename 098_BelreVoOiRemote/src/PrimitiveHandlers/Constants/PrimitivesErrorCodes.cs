namespace BelreVo.OiRemote.PrimitiveHandlers.Constants
{
    /// <summary>
    /// New canonical error codes for the new enhanced primitives core.
    /// </summary>
    public static class PrimitivesErrorCodes
    {
        /// <summary>
        /// An unexpected exception prevented the successful execution of the primitive.
        /// </summary>
        public const string InternalError = "InternalError";

        /// <summary>
        /// A invalid argument value prevented the successful execution of the primitive.
        /// </summary>
        public const string InvalidArgument = "InvalidArgument";

        /// <summary>
        /// There is no active workbook.
        /// </summary>
        public const string MissingActiveWorkbook = "MissingActiveWorkbook";

        /// <summary>
        /// Cell is in edit mode so the operation is not allowed.
        /// </summary>
        public const string InvalidOperationInCellEditMode = "InvalidOperationInCellEditMode";

        /// <summary>
        /// There is no active presentation.
        /// </summary>
        public const string MissingActivePresentation = "MissingActivePresentation";

        /// <summary>
        /// There is no active slide.
        /// </summary>
        public const string MissingActiveSlide = "MissingActiveSlide";

        /// <summary>
        /// Presentation couldn't be found.
        /// </summary>
        public const string PresentationNotFound = "PresentationNotFound";

        #region WriteTextFileIntoPresentation

        /// <summary>
        /// Used when the path does not exist.
        /// </summary>
        public const string ResourceNotFound = "ResourceNotFound";

        /// <summary>
        /// Used when access to the path is denied.
        /// </summary>
        public const string PermissionDenied = "PermissionDenied";

        /// <summary>
        /// Used when the path is a directory.
        /// </summary>
        public const string IsADirectory = "IsADirectory";

        /// <summary>
        /// Used when the path already exists
        /// </summary>
        public const string ResourceAlreadyExists = "ResourceAlreadyExists";

        /// <summary>
        /// A general IO error that does not fall into any of the predefined categories.
        /// </summary>
        public const string UnspecifiedIOError = "UnspecifiedIOError";

        #endregion
        #region PresLink

        /// <summary>
        /// The shape is locked and its value couldn't be modified.
        /// </summary>
        public const string LockedShape = "LockedShape";

        #endregion

        #region UpdatePitchbookPowerPointShapeLinks

        /// <summary>
        /// The shape type is not supported when refreshing shape links.
        /// This may happen when the shape does not exist on the targeted slide
        /// And therefore returns a shape ID of 0.
        /// </summary>
        public const string InvalidShapeType = "InvalidShapeType";

        /// <summary>
        /// The target slide can not be found on the corresponding presentation.
        /// </summary>
        public const string SlideNotFound = "SlideNotFound";

        /// <summary>
        /// The shape to update can not be found.
        /// </summary>
        public const string ShapeNotFound = "ShapeNotFound";

        /// <summary>
        /// The Shape Tag value is corrupted and can not be parsed.
        /// </summary>
        public const string ShapeTagReadFailed = "ShapeTagReadFailed";

        #endregion
        #region

        /// <summary>
        /// The underlying file for the shape does not exist or is otherwise unavailable.
        /// </summary>
        public const string LinkedFileUnavailable = "LinkedFileUnavailable";

        /// <summary>
        /// The underlying file for the shape could not be parsed.
        /// </summary>
        public const string LinkedFileInvalidFormat = "LinkedFileInvalidFormat";

        /// <summary>
        /// The shape does not have a PresLinkV4 available.
        /// </summary>
        public const string ShapeHasNoPresLinks = "ShapeHasNoPresLinks";

        #endregion
    }
}
