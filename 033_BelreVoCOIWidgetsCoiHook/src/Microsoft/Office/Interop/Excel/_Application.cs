namespace Microsoft.Office.Interop.Excel
{
    /// <summary>
    /// This is the below class with DispId(0) added as it is not included in old version of interop that our code is compiled against
    /// </summary>
    [System.Runtime.InteropServices.ComImportAttribute()]
    [System.Runtime.InteropServices.GuidAttribute("000208D5-0000-0000-C000-000000000046")]
    [System.Reflection.DefaultMemberAttribute("_Default")]
    public partial interface _Application
    {
        #region MethodID : 308
        /// <summary>
        /// Dispatch ids must match the host's type library, since calls are bound by these numbers
        /// rather than by name.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(308)]
        Workbook ActiveWorkbook
        {
            [return: System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.Interface)]
            [System.Runtime.InteropServices.DispIdAttribute(308)]
            [System.Runtime.CompilerServices.MethodImplAttribute(
                System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
        }
        #endregion
        #region MethodID : 0
        /// <summary>
        /// Id 0 is the default member, which lets the application object be read as a plain string
        /// value.
        /// </summary>
        [System.Runtime.InteropServices.DispIdAttribute(0)]
        string _Default
        {
            [return: System.Runtime.InteropServices.MarshalAs(
                System.Runtime.InteropServices.UnmanagedType.BStr)]
            [System.Runtime.InteropServices.DispIdAttribute(0)]
            [System.Runtime.CompilerServices.MethodImplAttribute(
                System.Runtime.CompilerServices.MethodImplOptions.InternalCall)]
            get;
            // Setter not generated because property "_Default" does not have a valid set method.
        }
        #endregion
    }
}
