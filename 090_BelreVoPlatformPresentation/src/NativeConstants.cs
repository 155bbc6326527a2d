namespace BelreVo.Platform.Presentation
{
    /// <summary>
    /// The Windows message box's default-button flags and the button ids it returns.
    /// </summary>
    internal static class NativeConstants
    {
        public const int MB_DEFBUTTON1 = 0x00000000;
        public const int MB_DEFBUTTON2 = 0x00000100;
        public const int MB_DEFBUTTON3 = 0x00000200;

        public const int IDOK = 1;
        public const int IDCANCEL = 2;
        public const int IDYES = 6;
        public const int IDNO = 7;
    }
}
