Imports System.IO
Imports System.Runtime.InteropServices.Marshal 'this is required because some of the DLL calls use GlobalLock(); to avoid name conflict, other calls have been corrected with Kernel32. prefix

Imports EvtaTra.Legacy.Office
Imports MSOCore = Microsoft.Office.Core

'****
'** Purpose: To implement data access methods for RalroMex File Links
'****
Public Class iDocProp

#Region "Private constants"
    Private Const gcDelim As String = "~"
    Private Const gcMaxChars As Integer = 255
    Private Const gcMaxChunk As Integer = 51000
    Private Const gcmsoPropertyTypeString As Integer = MSOCore.MsoDocProperties.msoPropertyTypeString
#End Region

End Class
