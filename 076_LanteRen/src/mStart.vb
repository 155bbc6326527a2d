Option Explicit On

''' <summary>
''' The add-in's start in Word: iPublic.Create calls NewPublic, then NewGlobal. The shared state of
''' mDOM (Word, the libraries) is set once; later calls find it set.
''' </summary>
Friend Module mStart

    ''' <summary>
    ''' Sets up the add-in's shared state for Word. rOK is True when the add-in may go on: Word is
    ''' there and the libraries are connected.
    ''' </summary>
    Public Sub NewPublic(ByRef rOK As Boolean, ByVal vApp As Microsoft.Office.Interop.Word.Application, Optional ByVal vSilent As Boolean = False)
        rOK = False
        If vApp Is Nothing Then Exit Sub
        ' iGlobal's members run through the main thread's dispatcher: Word's thread, which starts the add-in.
        EvtaTra.Utilities.MainThreadExecutor.Init(New DMVBLibB.iIntl.RegionStateSaver())
        mDOM.HostApp = vApp
        If mDOM.oDMVBLib Is Nothing Then mDOM.oDMVBLib = New diDMVBLib
        If mDOM.oDMLinkLib Is Nothing Then mDOM.oDMLinkLib = New diDMLinkLib
        If mDOM.WordHolder Is Nothing Then mDOM.WordHolder = New cWord
        mMenus.CreateDMMenus()
        rOK = True
    End Sub

    ''' <summary>The one iGlobal of the add-in.</summary>
    Public Function NewGlobal() As iGlobal
        If mDOM.oGlobal Is Nothing Then mDOM.oGlobal = New iGlobal
        Return mDOM.oGlobal
    End Function

End Module
