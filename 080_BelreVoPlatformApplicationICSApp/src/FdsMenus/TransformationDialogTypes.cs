namespace BelreVo.Platform.Application.ICS.Application.FdsMenus
{
    /// <summary>
    /// The kinds of dialog a right-click transformation names in its DialogType: the economic
    /// transformation's dialog or its information page.
    /// </summary>
    internal static class TransformationDialogTypes
    {
        public const string Transformation = "Transformation";
        public const string Info = "Info";
    }
}
