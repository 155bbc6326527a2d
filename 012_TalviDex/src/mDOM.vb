Module mDOM
    ''' <summary>
    ''' HostApp and oDMVBLib must be assigned before MaxFmlaLength, AuxFileFolderPath or
    ''' StyleCategories in mConst are used, since those read them directly.
    ''' </summary>
    Public HostApp As Microsoft.Office.Interop.Excel.Application, oDMVBLib As DMVBLibB.iVBLibPublic
    Public oDMXLLib As GaldaTro.iXLLibPublic
    Public UserSettings As cUserSettings
    Public Bookmarks As Collection
    Public BookmarkTracker As Integer
    Public LastPaintbrushStyleIndex As Integer

    Public AccessLevel As DMVBLibB.iEnum.ConstAccessLevel   'Keep in module for eventual cloud-based activation
    Public bRespond As Boolean

    Public currentUserSettingForm As Object   ' the open VbaForms.fUserSettings; Object, as Mono loads no WPF type
    Public Function DebugMode() As Boolean
        Static bMode As Boolean
        Static bDelete As Boolean
        Dim bDebug As Boolean
        DebugMode = bDebug
    End Function
    Private Function Test(ByRef rFlag As Boolean) As Boolean
        Test = True
        rFlag = True
    End Function

    Public Sub Unload(p1 As Object, form As Microsoft.Office.Interop.Excel.Window)
        Dim errorMessage = "A WPF form tried calling the global Unload method to unload itself.  Should probably comment out the Unload or clear the form variable instead."
        If form IsNot Nothing Then
            errorMessage += vbCr & "Form caption: " + form.Caption
        End If
        ' Always throws. The caption is added only when a window is passed, so the error names it.
        Throw New NotImplementedException(errorMessage)
    End Sub

    Public ReadOnly Property ExcelHandle As IntPtr
        Get
            ' Returns IntPtr.Zero while HostApp is unset instead of failing.
            Return If(HostApp Is Nothing, IntPtr.Zero, New IntPtr(HostApp.Hwnd))
        End Get
    End Property
    ''' <summary>
    ''' Lets go of Excel and the two libraries when the product is disposed.
    ''' </summary>
    ''' <summary>
    ''' Excel's selection; with vRangeOnly, Nothing when something other than cells is selected.
    ''' </summary>
    Public Function DMSelection(Optional vRangeOnly As Boolean = True) As Object
        If vRangeOnly Then Return TryCast(HostApp.Selection, Microsoft.Office.Interop.Excel.Range)
        Return HostApp.Selection
    End Function

    Public Sub Terminate()
        HostApp = Nothing
        oDMVBLib = Nothing
        oDMXLLib = Nothing
    End Sub
End Module
