namespace BelreVo.OiRemote.Features.Enums
{
    /// <summary>
    ///     Indicates modality (modal/modeless).
    /// </summary>
    public enum Modality
    {
        /// <summary>
        ///     Modal.
        /// </summary>
        Modal,

        /// <summary>
        ///     Modeless.
        /// </summary>
        Modeless
    }
}
