namespace BelreVo.Platform.Application.ICS.IO
{
    /// <summary>
    /// Gui path style.
    /// </summary>
    public enum GuiPathStyle
    {
        /// <summary>
        /// NoSignature is the default value, since it is first and equals zero.
        /// </summary>
        NoSignature,
        WithSignature
    }
}
