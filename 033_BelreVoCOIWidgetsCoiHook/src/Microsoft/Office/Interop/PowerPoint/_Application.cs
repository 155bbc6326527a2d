namespace Microsoft.Office.Interop.PowerPoint
{
    /// <summary>
    /// This is the below class with DispId(0) added as it is not included in old version of interop that our code is compiled against
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("91493442-5A91-11CF-8700-00AA0060263B")]
    [System.Reflection.DefaultMemberAttribute("Name")]
    public partial interface _Application
    {
        #region MethodID : 0
        /// <summary>
        /// Id 0 makes Name the default member, so reading the application object's value yields its
        /// name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(0)]
        string Name
        {
            [return: System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [System.Runtime.CompilerServices.MethodImplAttribute(
                System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            // Setter not generated because property "Name" does not have a valid set method.
        }
        #endregion
    }
}
