using Microsoft.Office.Interop.Excel;
using System;
using System.Runtime.InteropServices;

namespace BelreVo.Utilities.Office.Excel
{
    /// <summary>
    /// Extends the functionality of the Excel <see cref="Sheets"/> object.
    /// </summary>
    public static class ExcelSheetsExtensions
    {
        /// <summary>
        /// Retrieves a <see cref="_Worksheet"/> or <see cref="_Chart"/> object with the specified name.
        /// </summary>
        /// <param name="sheets">The sheets collection.</param>
        /// <param name="name">A value that specifies the name of the sheet to return.</param>
        /// <returns>The sheet object if it exists, otherwise null</returns>
        public static object GetByNameOrDefault(this Sheets sheets, string name)
        {
            if (sheets is null)
            {
                throw new ArgumentNullException(nameof(sheets));
            }
            try
            {
                // The indexer throws instead of returning null when the name is missing.
                return sheets[name];
            }
            catch (COMException ex) when (ex.HResult == unchecked((int)0x8002000B))
            {
                // Only this HRESULT is mapped to null for a missing name. Every other COM failure
                // propagates.
                return null;
            }
        }
    }
}
