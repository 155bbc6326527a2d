Option Strict Off
Option Explicit On
Imports PowerPoint = Microsoft.Office.Interop.PowerPoint


Namespace DMPresLinkPPT
Partial Class fApplyMaster
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    Private gPres As PowerPoint.Presentation
    Private gEvents As Boolean
    ''' <summary>
    ''' Step panels in frmStep use indexes 0 to 4, but their captions number them 1 to 5.
    ''' </summary>
    Private gStep As Integer
    Private gOrigBlackWhite As Boolean   'original black and white setup in source pot.

End Class
End Namespace
