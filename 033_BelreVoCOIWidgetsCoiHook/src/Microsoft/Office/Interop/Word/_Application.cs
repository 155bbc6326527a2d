namespace Microsoft.Office.Interop.Word
{
    /// <summary>
    /// This is the below class with DispId(0) added as it is not included in old version of interop that our code is compiled against
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("00020970-0000-0000-C000-000000000046")]
    [System.Reflection.DefaultMemberAttribute("Name")]
    public partial interface _Application
    {
        #region MethodID : 0
        /// <summary>
        /// Id 0 makes Name the default member; it is read-only, as no setter is declared.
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
