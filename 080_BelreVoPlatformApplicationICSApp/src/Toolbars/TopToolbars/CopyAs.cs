namespace BelreVo.Platform.Application.ICS.Application.Toolbars.TopToolbars
{
    /// <summary>
    /// The toolbar's "Copy as" choices (TopToolbarStringResources: Bitmap, Metafile, ActiveChart).
    /// </summary>
    public enum CopyAs
    {
        Bitmap,
        Metafile,
        ActiveChart
    }
}
