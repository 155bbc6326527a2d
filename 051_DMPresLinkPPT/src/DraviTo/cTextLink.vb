Imports DMPPTLib
Imports DMVBLibB.iConst2
Imports DMVBLibB.iVBLibConst2
Imports EvtaTra.Utilities
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Windows.Forms
Imports System.Web
Imports System.Runtime.InteropServices

Namespace DraviTo
    <ComVisible(False)>
    Partial Public Class cTextLink
        ''' <summary>
        ''' The class is hidden from COM, so this field is reachable only from .NET code.
        ''' </summary>
        Public SrcLM As DMVBLibB.iSrcLM

    End Class

End Namespace
