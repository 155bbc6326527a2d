' Temporarily overrides Excel application settings and puts them back when the object is disposed.
' SaveState turns each flag into an ordSetting and calls StartSaver. StartSaver passes the default
' from gDefaultValues to ApplyAppSetting, which writes it and returns the value it replaced.
' StartSaver stores that value in gSavedValues and marks the slot in gActiveSavers. OnDispose,
' reached through Dispose or RestoreState, writes the flagged values back.
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices.Marshal
Imports EvtaTra
Imports EvtaTra.Utilities

Partial Public Class iXLState
    Inherits EvtaTra.DisposableBase

    ''' <summary>
    ''' Bits can be combined with Or, e.g. dmSaveXLEvents Or dmSaveDisplayAlerts is 9. Bit values
    ''' don't follow ordSetting order (DM events is 4, screen updating 2); only SaveState links each
    ''' flag to its setting, and the xlsave names are aliases.
    ''' </summary>
    Public Enum dmSaveFlags
        dmSaveXLEvents = 1
        dmSaveDMEvents = 4
        dmSaveScreenUpdating = 2
        dmSaveDisplayAlerts = 8
        dmSaveCalculation = 16
        dmSaveLockUpdating = 32
        dmCalculateBeforeSave = 64
        xlsaveTurnOffEvents = dmSaveXLEvents
        xlsaveTurnOffAlerts = dmSaveDisplayAlerts
    End Enum

    ''' <summary>
    ''' Each value indexes the three arrays, and OnDispose casts array indexes back to this enum, so
    ''' values must run without gaps; up to sixteen fit the arrays.
    ''' </summary>
    Private Enum ordSetting    'ordinal AppSettings - MUST be 0 based, ascending
        ordXLEvents
        ordScreenUpdating
        ordDMEvents
        ordDisplayAlerts
        ordCalculation
        ordLockUpdating
        ordCalculateBeforeSave
    End Enum

    ''' <summary>
    ''' Read only by ExcelHwnd; every other Excel access uses mDOM.HostApp.
    ''' </summary>
    Private gSavedHostApp As Excel.Application
    Public WriteOnly Property HostApp() As Excel.Application
        Set(ByVal value As Excel.Application)
            gSavedHostApp = value
        End Set
    End Property

    'Support for 16 XL app settings (0-15)
    Private ReadOnly gActiveSavers(15) As Boolean
    ''' <summary>
    ''' A slot is restored only while gActiveSavers is True for it; a slot whose default is Nothing
    ''' makes StartSaver log an error instead of saving.
    ''' </summary>
    Private ReadOnly gSavedValues(15) As Object
    Private ReadOnly gDefaultValues(15) As Object

    Public Sub New()
        ' Most settings are switched off while saved; calculation goes to manual and the window
        ' lock is switched on.
        gDefaultValues(CInt(ordSetting.ordXLEvents)) = False
        gDefaultValues(CInt(ordSetting.ordScreenUpdating)) = False
        gDefaultValues(CInt(ordSetting.ordDMEvents)) = False
        gDefaultValues(CInt(ordSetting.ordDisplayAlerts)) = False
        gDefaultValues(CInt(ordSetting.ordCalculation)) = Excel.XlCalculation.xlCalculationManual
        gDefaultValues(CInt(ordSetting.ordLockUpdating)) = True
        gDefaultValues(CInt(ordSetting.ordCalculateBeforeSave)) = False
    End Sub

    ''' <summary>
    ''' Any failure is logged by ErrHandler and leaves the slot inactive, so OnDispose won't touch
    ''' that setting. A second save of the same slot before restoring replaces the stored value with
    ''' the one then current.
    ''' </summary>
    Private Sub StartSaver(ByVal vSettingID As ordSetting)
        On Error GoTo ErrHandler

        Dim vNewSetting As Object = gDefaultValues(CInt(vSettingID))
        If IsNothing(vNewSetting) Then
            Err.Raise(vbObjectError, , "No default value for setting with ID=" & CInt(vSettingID))
            Exit Sub
        End If

        Dim vSavedSetting As Object = Nothing
        If Not ApplyAppSetting(vSettingID, vNewSetting, vSavedSetting) Then Exit Sub
        gSavedValues(CInt(vSettingID)) = vSavedSetting
        gActiveSavers(CInt(vSettingID)) = True
        Exit Sub
ErrHandler:
        Logger.LogError(Err.Description)
    End Sub

    ''' <summary>
    ''' Returns True only when the Select block completes; each Exit Function and the handler leave
    ''' False. OnDispose omits rCurrentSetting, discarding what it reads.
    ''' </summary>
    Private Function ApplyAppSetting(ByVal vSettingID As ordSetting, _
                                     ByVal vNewSetting As Object, _
                            Optional ByRef rCurrentSetting As Object = Nothing) As Boolean
        On Error GoTo ErrHandler

        Dim myApp As Excel.Application = mDOM.HostApp
        If myApp Is Nothing Then
            Err.Raise(vbObjectError, , "Host app is Nothing")
            Exit Function
        End If

        With myApp
            Select Case vSettingID
                Case ordSetting.ordScreenUpdating
                    rCurrentSetting = .ScreenUpdating
                    .ScreenUpdating = CBool(vNewSetting)

                Case ordSetting.ordXLEvents
                    rCurrentSetting = .EnableEvents
                    .EnableEvents = CBool(vNewSetting)

                Case ordSetting.ordDisplayAlerts
                    rCurrentSetting = .DisplayAlerts
                    .DisplayAlerts = CBool(vNewSetting)

                Case ordSetting.ordCalculation
                    rCurrentSetting = oWorkbook.ApplyCalculationSetting(CInt(vNewSetting))
                    ' A zero result counts as failure, so nothing is saved.
                    If rCurrentSetting = 0 Then Exit Function

                Case ordSetting.ordDMEvents
                    rCurrentSetting = oDMVBLib.iProduct.EventsOn()
                    oDMVBLib.iProduct.EnableEvents(vNewSetting)

                ' Saving locks drawing of Excel's window and records False, so the restore takes
                ' the Else branch and LockWindowUpdate(0) unlocks it. A zero handle or a failed
                ' lock returns False.
                Case ordSetting.ordLockUpdating
                    Dim lHwnd As Integer = ExcelHwnd()
                    If lHwnd = 0 Then Exit Function
                    If vNewSetting = True Then
                        If DMUtilities.Win.LockWindowUpdate(lHwnd) = 0 Then Exit Function
                        rCurrentSetting = False
                    Else
                        DMUtilities.Win.LockWindowUpdate(0)
                    End If

                Case ordSetting.ordCalculateBeforeSave
                    rCurrentSetting = .CalculateBeforeSave
                    .CalculateBeforeSave = CBool(vNewSetting)

                Case Else
                    Err.Raise(vbObjectError, , "Unhandled ID value: " & CInt(vSettingID))
                    Exit Function
            End Select
        End With
        ApplyAppSetting = True
        Exit Function

ErrHandler:
        Logger.LogError(Err.Description)
    End Function

    ''' <summary>
    ''' Turns off (or on, for the lock) each setting the flags name, keeping how it was, until the
    ''' state is disposed (RestoreState).
    ''' </summary>
    Public Sub SaveState(ByVal vFlags As dmSaveFlags)
        If vFlags.HasFlag(dmSaveFlags.dmSaveXLEvents) Then StartSaver(ordSetting.ordXLEvents)
        If vFlags.HasFlag(dmSaveFlags.dmSaveScreenUpdating) Then StartSaver(ordSetting.ordScreenUpdating)
        If vFlags.HasFlag(dmSaveFlags.dmSaveDMEvents) Then StartSaver(ordSetting.ordDMEvents)
        If vFlags.HasFlag(dmSaveFlags.dmSaveDisplayAlerts) Then StartSaver(ordSetting.ordDisplayAlerts)
        If vFlags.HasFlag(dmSaveFlags.dmSaveCalculation) Then StartSaver(ordSetting.ordCalculation)
        If vFlags.HasFlag(dmSaveFlags.dmSaveLockUpdating) Then StartSaver(ordSetting.ordLockUpdating)
        If vFlags.HasFlag(dmSaveFlags.dmCalculateBeforeSave) Then StartSaver(ordSetting.ordCalculateBeforeSave)
    End Sub

    ''' <summary>
    ''' Puts back every setting saved, the last saved first.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        ' Runs from slot 15 down to 0, the reverse of SaveState's ascending order, so the window
        ' lock (5) is released before calculation (4) returns. Each slot is cleared even if its
        ' restore fails, so it is not applied twice.
        For i = gActiveSavers.Length - 1 To 0 Step -1
            If gActiveSavers(i) Then
                ApplyAppSetting(CType(i, ordSetting), gSavedValues(i))
                gActiveSavers(i) = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' The handle of Excel's main window (0 when it has none).
    ''' </summary>
    Private Function ExcelHwnd() As Integer
        Return If(gSavedHostApp, mDOM.HostApp).Hwnd
    End Function

    Public Sub RestoreState()
        MyBase.Dispose()
    End Sub

End Class
