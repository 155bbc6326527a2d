Option Explicit On

Namespace DMPresLinkPPT
''' <summary>
''' The add-in's start in PowerPoint: iPublic.Create calls NewPublic, then NewGlobal. The shared
''' state of mDOM (PowerPoint, the libraries) is set once; later calls find it set.
''' </summary>
Friend Module mStart

    ''' <summary>
    ''' Sets up the add-in's shared state for PowerPoint (also DMUtilities' Office application, which
    ''' its logging and dialogs read). rOK is True when the add-in may go on:
    ''' PowerPoint is there and the libraries are connected.
    ''' </summary>
    Public Sub NewPublic(ByRef rOK As Boolean, ByVal vApp As Microsoft.Office.Interop.PowerPoint.Application, Optional ByVal vSilent As Boolean = False)
        rOK = False
        If vApp Is Nothing Then Exit Sub
        ' iGlobal's members run through the main thread's dispatcher: PowerPoint's thread, which starts the add-in.
        EvtaTra.Utilities.MainThreadExecutor.Init(New DMVBLibB.iIntl.RegionStateSaver())
        mDOM.HostApp = vApp
        DMUtilities.Globals.OfficeApplication = New BelreVo.Utilities.Office.PowerPoint.PowerPointApplication(vApp)
        If mDOM.oDMVBLib Is Nothing Then mDOM.oDMVBLib = New diDMVBLib
        If mDOM.oDMPPTLib Is Nothing Then mDOM.oDMPPTLib = New diDMPPTLib
        If mDOM.oDMLinkLib Is Nothing Then mDOM.oDMLinkLib = New diDMLinkLib
        If Not DMPPTLib.iPPTLibPublic.Instance().Init(vApp) Then Exit Sub
        If mDOM.PPTHolder Is Nothing Then mDOM.PPTHolder = New cPPT
        rOK = True
    End Sub

    ''' <summary>The one iGlobal of the add-in.</summary>
    Public Function NewGlobal() As iGlobal
        If mDOM.oGlobal Is Nothing Then mDOM.oGlobal = New iGlobal
        Return mDOM.oGlobal
    End Function

End Module
End Namespace
