' Fields of a slide link: its source landmark, slide, target index, tag value and a helper
' integer. Option Compare Text makes this file's string comparisons case-insensitive, and
' ComVisible(False) hides the class from COM.
Option Compare Text

Imports DMPPTLib
Imports DMVBLibB
Imports DMCOILib
Imports EvtaTra
Imports EvtaTra.Utilities
Imports DMVBLibB.iConst2
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop.PowerPoint
Imports System
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms

Namespace DMPresLinkPPT
    <ComVisible(False)>
    Public Class cSlideLink

        Public Const SrcLMEvaluateOnly = True
        Const kMODULE_NAME = "cSlideLink."

        'identifying properties of a slide link
        Public SrcLM As DMVBLibB.iSrcLM
        Public Slide As PowerPoint.Slide

        Public LinkedSlideHelper As Integer
        Public TargetSlideIndex As Integer
        Public LinkTagValue As String

    End Class

End Namespace
