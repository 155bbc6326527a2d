namespace BelreVo.Platform.Browser.Toolbar
{
    /// <summary>
    /// Holds 96.0, the DPI that toolbar images are checked against and converted to.
    /// </summary>
    public static class DPIConstant
    {
        public static readonly double CorrectDPI = 96.0;
    }
}
