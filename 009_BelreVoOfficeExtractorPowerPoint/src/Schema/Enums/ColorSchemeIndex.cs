namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    ///<summary> Color scheme index</summary>
    public enum ColorSchemeIndex
    {
        ///<summary>Color is not in the color scheme</summary>
        NotSchemeColor = 0,

        ///<summary>Background</summary>
        Background = 1,

        ///<summary>Foreground</summary>
        Foreground = 2,

        ///<summary>Shadow</summary>
        Shadow = 3,

        ///<summary>Title</summary>
        Title = 4,

        ///<summary>Fill</summary>
        Fill = 5,

        ///<summary>First accent color</summary>
        Accent1 = 6,

        ///<summary>Second accent color</summary>
        Accent2 = 7,

        ///<summary>Third accent color</summary>
        Accent3 = 8,

        ///<summary>Multiple colors are chosen</summary>
        SchemeColorMixed = -2
    }
}
