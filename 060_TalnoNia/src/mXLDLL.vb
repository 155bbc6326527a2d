' Connects Excel to PowerPoint and detects when several Excel processes are running. SendToPPT and
' QuickGrab both go through the late-bound object from CallPPT, and SendToPPT does so only after
' CanSendToPPT approves. CheckForMultipleWnds resets and then sets the shared fields
' LastXLErrLocateResult and LastXLErrMsg, so those fields describe only its latest call. It takes
' the message text from BuildMultipleUIProcessesErrorMessage.
Option Strict Off
Option Explicit On

Imports DMVBLibB

Imports EvtaTra.Utilities
Imports BelreVo.Office.Productivity.Core

Module mXLDLL
    Public LastXLErrLocateResult As Integer
    Public LastXLErrMsg As String

    Public Enum TargetApplication
        PowerPoint 'RalroMex.TargetApplication.PowerPoint.ToString()
        Word 'RalroMex.TargetApplication.Word.ToString()
    End Enum

    Private Const msoThemeAccent1 As Integer = 5 '&H5
    Private Const msoThemeAccent2 As Integer = 6 '&H6
    Private Const msoThemeAccent3 As Integer = 7 '&H7
    Private Const msoThemeAccent4 As Integer = 8 '&H8
    Private Const msoThemeAccent5 As Integer = 9 '&H9
    Private Const msoThemeAccent6 As Integer = 10 '&HA
    Private Const msoThemeDark1 As Integer = 1 '&H1
    Private Const msoThemeDark2 As Integer = 3 '&H3
    Private Const msoThemeFollowedHyperlink As Integer = 12 '&HC
    Private Const msoThemeHyperlink As Integer = 11 '&HB
    Private Const msoThemeLight1 As Integer = 2 '&H2
    Private Const msoThemeLight2 As Integer = 4 ' &H4

    'add to ensure strictoff
    Public Sub SendToPPT(ByVal csv As String)
        Try

            Dim ppt As Object = mPPA.GetOpenPPT
            ' When PowerPoint cannot take the data, the user is warned and nothing is sent.
            If Not mPPA.CanSendToPPT(ppt) Then
                iScreen.DMMsgBox("", dmPowerpointIsUnavailableMsg, MsgBoxStyle.Exclamation, dmPlainCaption(), Nothing, 0UI)
                Exit Sub
            End If

            ' Any failure in the lookup or in ImportCSV is logged as a warning and never rethrown.
            Dim xPPT = CallPPT()
            xPPT.ImportCSV(csv)

        Catch ex As Exception
            Logger.LogWarning(ex.ToString)

        End Try
    End Sub

    Public Function ShouldActivateTargetApplication(ByVal vTargetApplicationName As TargetApplication) As Boolean

        ' The prompt is given HostApp's window handle as an IntPtr, and its text comes from
        ' ExportSuccessMsg with the name of the enum member, such as Word.
        Return oDMLinkLib.iTools.PromptToActivateTargetApp(CType(HostApp.Hwnd, IntPtr), oDMLinkLib.iConst.ExportSuccessMsg(vTargetApplicationName.ToString()))

    End Function

    Private Function BuildMultipleUIProcessesErrorMessage() As String
        Dim ProcessesCount As Integer = DMUtilities.ExcelUtils.GetProcessCount()
        Dim UIProcessesCount As Integer = DMUtilities.ExcelUtils.NumberOfUIProcesses()
        ' Hidden equals total minus visible: with 3 processes of which 1 shows UI, the text starts
        ' Number of UI processes: 1. Number of Hidden processes: 2.
        Dim HiddenProcessesCount As Integer = ProcessesCount - UIProcessesCount
        Dim nbxlApp

        Dim ProcessesList As List(Of Process) = DMUtilities.ExcelUtils.GetUIProcessList()
        Dim sb = String.Format("Number of UI processes: {0}. Number of Hidden processes: {1}", UIProcessesCount, HiddenProcessesCount)
        ' Each pass reformats sb with the new sentence appended, so the message reads the counts,
        ' then each process's title followed by its workbook names.
        For Each uiProcess In ProcessesList
            'log the window title & all related workbooks
            sb = String.Format("{0}. Process Title is {1}", sb, uiProcess.MainWindowTitle)

            nbxlApp = DMUtilities.ExcelUtils.GetAppFromHwnd(uiProcess.MainWindowHandle)
            ' ?. leaves wbs as Nothing when no application is found for the window; that process
            ' then adds only its title.
            Dim wbs = nbxlApp?.Workbooks
            If Not wbs Is Nothing Then
                ' Workbooks is a 1-based COM collection, hence 1 To Count.
                For j As Integer = 1 To wbs.Count
                    sb = String.Format("{0}. WorkBook Name is {1}", sb, wbs(j).FullName)
                Next

            End If

        Next
        Return sb
    End Function


    ''' <summary>
    ''' True when Excel runs more than once: then it is unclear which instance holds the selection.
    ''' LastXLErrLocateResult and LastXLErrMsg then say whether the other instances show windows.
    ''' </summary>
    Public Function CheckForMultipleWnds() As Boolean
        ' Reset first, so a single-process run never keeps the codes from an earlier call.
        LastXLErrLocateResult = DMVBLibB.mConst.dmLocateOK
        LastXLErrMsg = ""
        If DMUtilities.ExcelUtils.GetProcessCount() <= 1 Then Return False
        ' With two or more processes, several with UI gives the multi-window code; otherwise the
        ' extra processes are hidden ones.
        If DMUtilities.ExcelUtils.NumberOfUIProcesses() > 1 Then
            LastXLErrLocateResult = DMVBLibB.mConst.dmLocateXLMultiWnds
        Else
            LastXLErrLocateResult = DMVBLibB.mConst.dmLocateXLHiddenWnds
        End If
        LastXLErrMsg = BuildMultipleUIProcessesErrorMessage()
        Logger.LogWarning(LastXLErrMsg)
        Return True
    End Function

    ''' <summary>
    ''' Hands the selection to PowerPoint, which imports it as rDestinationType. The arguments travel
    ''' to PowerPoint's QuickGrabFromXL in the order they are given here.
    ''' </summary>
    Public Function QuickGrab(ByRef rOrigSelectionDir As String, ByRef rShowGraphAlert As Boolean, ByRef rTimeoutSkip As Boolean, ByRef rDestinationType As Integer, ByRef rSkipPrompt As Boolean) As Integer
        ' CInt converts the late-bound result; nothing here catches a PowerPoint failure, so it
        ' reaches the caller.
        Return CInt(CallPPT().QuickGrabFromXL(New Object() {rOrigSelectionDir, rShowGraphAlert, rTimeoutSkip, rDestinationType, rSkipPrompt}))
    End Function

End Module
