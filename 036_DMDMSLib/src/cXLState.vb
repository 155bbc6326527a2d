' Temporarily changes settings of the host application (events, screen updating, alerts,
' calculation, window locking) and the DM product's events, remembering each previous value. Each
' setting's ordSetting number indexes three parallel arrays: the default to apply, the value saved
' before applying, and whether a saver is active. StartSaver applies the default through
' ApplyAppSetting and records the old value only when that call reports success.
Imports EvtaTra.Utilities.Logger

Friend Partial Class cXLState

    ''' <summary>
    ''' Values 0 to 5 index the arrays below and fix the bit positions in dmSaveFlags, so reordering
    ''' them changes both.
    ''' </summary>
    Private Enum ordSetting As Integer
        ordXLEvents
        ordScreenUpdating
        ordDMEvents
        ordDisplayAlerts
        ordCalculation
        ordLockUpdating
    End Enum

#Region "Instance Variables"

    Private gSavedHostApp As Object
    ''' <summary>
    ''' Sixteen slots (0 to 15) each, indexed by ordSetting.
    ''' </summary>
    Private gActiveSavers(15) As Boolean

    Private gSavedValues(15) As Object
    Private gDefaultValues(15) As Object   ' what to set the property to when Stop is called

#End Region

#Region "Constructor and Destructor"

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

#End Region

#Region "Methods"

    Private Sub StartSaver(ByVal vSettingID As ordSetting)
        Dim vCurrent As Object
        Dim vDefault As Object

        On Error GoTo ErrorHandler

        vDefault = gDefaultValues(vSettingID)
        ' A missing default makes Err.Raise jump to ErrorHandler, which logs it; nothing is
        ' applied or recorded.
        If IsNothing(vDefault) Then
            ' This really should have been handled when the setting was requested
            Err.Raise(-2147221504, , "No default value for setting with ID=" & vSettingID)
            Exit Sub
        End If

        ' On failure the saved value and active flag for this setting are left as they were.
        If Not ApplyAppSetting(vSettingID, vDefault, vCurrent) Then Exit Sub
        gSavedValues(vSettingID) = vCurrent
        gActiveSavers(vSettingID) = True

        GoTo GracefulExit
ErrorHandler:
        LogError(Err.Description)
        Exit Sub
GracefulExit:
    End Sub

    ''' <summary>
    ''' Sets one setting to vNewSetting and returns its prior value in rCurrentSetting; the result
    ''' is True only when the Select finishes, since every early Exit Function or raised error
    ''' leaves the default False.
    ''' </summary>
    Private Function ApplyAppSetting(ByVal vSettingID As ordSetting, vNewSetting As Object,
                                     Optional ByRef rCurrentSetting As Object = Nothing) As Boolean

        On Error GoTo ErrorHandler
        Dim vHostApp As Object = HostApp
        If vHostApp Is Nothing Then
            Err.Raise(-2147221504, , "Host app is Nothing")
            Exit Function
        End If
        With vHostApp
            Select Case vSettingID
                Case ordSetting.ordScreenUpdating
                    rCurrentSetting = .ScreenUpdating
                    .ScreenUpdating = vNewSetting

                Case ordSetting.ordXLEvents
                    rCurrentSetting = .EnableEvents
                    .EnableEvents = vNewSetting

                Case ordSetting.ordDisplayAlerts
                    rCurrentSetting = .DisplayAlerts
                    .DisplayAlerts = vNewSetting

                Case ordSetting.ordCalculation
                    If ActiveWorkbook() Is Nothing Then
                        LogWarning("No active workbook. Calculation settings will not be changed.")
                        Exit Function
                    Else
                        ' The return of ApplyCalculationSetting is kept as the prior value, and 0
                        ' counts as failure.
                        rCurrentSetting = ApplyCalculationSetting(CInt(vNewSetting))
                        If rCurrentSetting = 0 Then Exit Function
                    End If

                Case ordSetting.ordDMEvents
                    rCurrentSetting = oDMVBLib.iProduct.EventsOn("")
                    Call oDMVBLib.iProduct.EnableEvents(vNewSetting, "")

                Case ordSetting.ordLockUpdating
                    Dim vTargetHwnd As Integer = ExcelHwnd()
                    If vTargetHwnd = 0 Then Exit Function
                    ' Locking records False as the prior value, so passing that back later takes
                    ' the unlock branch, LockWindowUpdate(0); a lock call returning 0 counts as
                    ' failure.
                    If vNewSetting = True Then
                        If DMUtilities.Win.LockWindowUpdate(vTargetHwnd) = 0 Then
                            Exit Function
                        Else
                            rCurrentSetting = False
                        End If
                    Else
                        Call DMUtilities.Win.LockWindowUpdate(0)
                    End If

                Case Else
                    Err.Raise(-2147221504, , "Unhandled ID value: " & vSettingID)
                    Exit Function
            End Select
        End With

        ApplyAppSetting = True

        GoTo GracefulExit
ErrorHandler:
        LogError(Err.Description)
GracefulExit:
    End Function

#End Region

#Region "Constants, enums, etc."

    ''' <summary>
    ''' Equals 1, the XLEvents bit.
    ''' </summary>
    Private Const gcFlagDefault As Integer = dmSaveFlags.dmSaveXLEvents

    Public Enum dmSaveFlags
        ''' <summary>
        ''' Each flag is 2 raised to its ordSetting: XLEvents 1, ScreenUpdating 2, DMEvents 4,
        ''' DisplayAlerts 8, Calculation 16, LockUpdating 32, so flags combine with Or without
        ''' overlap.
        ''' </summary>
        dmSaveXLEvents = 2 ^ ordSetting.ordXLEvents
        dmSaveDMEvents = 2 ^ ordSetting.ordDMEvents
        dmSaveScreenUpdating = 2 ^ ordSetting.ordScreenUpdating
        dmSaveDisplayAlerts = 2 ^ ordSetting.ordDisplayAlerts
        dmSaveCalculation = 2 ^ ordSetting.ordCalculation
        dmSaveLockUpdating = 2 ^ ordSetting.ordLockUpdating
    End Enum

#End Region
End Class
