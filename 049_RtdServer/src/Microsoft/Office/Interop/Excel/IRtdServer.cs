/*
 * Excel's RTD server contract. ServerStart receives the callback object, and ConnectData registers
 * a topic id with its string arguments. RefreshData returns the changed topic ids and values and
 * sets TopicCount. DisconnectData and ServerTerminate release topics and the server.
 * TypeIdentifier allows type equivalence with Excel's own definition.
 */
using System;
using System.Runtime.InteropServices;

namespace Microsoft.Office.Interop.Excel
{
   [ComImport, Guid("EC0E6191-DB51-11D3-8F3E-00C04F3651B8")]
   [TypeIdentifier]
   public interface IRtdServer
   {
      [DispId(10)]
      int ServerStart([In] [MarshalAs(UnmanagedType.Interface)] IRTDUpdateEvent CallbackObject);

      [DispId(11)]
      [return: MarshalAs(UnmanagedType.Struct)]
      object ConnectData([In] int TopicID, [In] ref Array Strings,
                         [In] [Out] ref bool GetNewValues);

      [DispId(12)]
      Array RefreshData([In] [Out] ref int TopicCount);

      [DispId(13)]
      void DisconnectData([In] int TopicID);

      [DispId(14)]
      int Heartbeat();

      [DispId(15)]
      void ServerTerminate();
   }
}
