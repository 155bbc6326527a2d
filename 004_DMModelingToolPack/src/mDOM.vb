' Holds a module-wide library object, the access level and a load flag, plus two helpers: a
' lookup-table case factory and the handle of Excel's main window.
Imports DMVBLibB.iEnum

Module mDOM

    ''' <summary>
    ''' Created when the module is first used and then shared by every caller through the module.
    ''' </summary>
    Public oDMCoiLib As New DMCoiCom.DMCoiLib
    Public AccessLevel As DMVBLibB.iEnum.ConstAccessLevel
    Public bProgramLoaded As Boolean

#Region "API"

    Public Function DebugMode() As Boolean
        Dim lFlag As Boolean
        DebugMode = lFlag
    End Function

    Private Function Test(ByRef rFlag As Boolean) As Boolean
        Test = True
        rFlag = True
    End Function

    Public Function NewLookupTableCase(ByVal vLabel As String, ByVal vTextbox As String, ByVal vCheckbox As Boolean, ByVal vRefEdit As String) As iLookupTableCase
        NewLookupTableCase = New iLookupTableCase

        With NewLookupTableCase
            .Label = vLabel
            .Textbox = vTextbox
            .Checkbox = vCheckbox
            .RefEdit = vRefEdit
        End With
    End Function

#End Region

#Region "Excel API"

    '''' <summary>
    '''' This function aims to detect the main Excel window 
    '''' </summary>
    '''' <returns>Handle to the main Excel window</returns>
    Public ReadOnly Property ExcelHandle As IntPtr
        Get
            ' Without a host application there is no window, so a zero handle is returned instead
            ' of failing.
            If HostApp Is Nothing Then
                Return IntPtr.Zero
            Else
                Return New IntPtr(HostApp.Hwnd)
            End If
        End Get
    End Property

#End Region

End Module
