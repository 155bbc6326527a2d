Imports System
Imports System.Globalization

Imports EvtaTra
Imports EvtaTra.Utilities

Partial Public Class iDMState : Inherits DisposableBase
'*
'**    Purpose: programmable RalroMex environment setting helper
'*

#Region "Public types, constants, and enums"

    Public Enum dmStateFlags
        dmStateRegion = 1
        dmStateDMEvents = 2
    End Enum
#End Region

#Region "Private constants and enums"
    Private Const gcFlagDefault = dmStateFlags.dmStateRegion

    Private Enum ordDMSetting
        ordRegion
        ordDMEvents
        ordMAX
    End Enum

#End Region

#Region "Private member variables"

    Private gActiveSavers(ordDMSetting.ordMAX - 1) As Boolean   'helps to know whether or not to restore a given value
    Private gSavedValues(ordDMSetting.ordMAX - 1) As Object    'the values that were replaced
    Private gDefaultValues(ordDMSetting.ordMAX - 1) As Object    'the values that should be restored if requested via gActiveSavers()

#End Region

#Region "Initialize and Terminate"

    Public Sub New()
        Me.New(gcFlagDefault)
    End Sub

    Public Sub New(ByVal vFlags As Integer)
        MyBase.New()

        Class_Initialize_Renamed()

        Me.SaveState(vFlags)
    End Sub

    Protected Overrides Sub OnDispose()
        Try
            Me.RestoreState()
        Catch
        End Try
    End Sub

#Region "Class Level Methods"

    Private Sub StartSaver(ByVal vSettingID As ordDMSetting)
        On Error GoTo ErrorHandler
        Dim lCurrentSetting As Object
        Dim lDefault As Object

        lCurrentSetting = System.Globalization.CultureInfo.CurrentCulture
        lDefault = Me.gDefaultValues(vSettingID)
        If IsNothing(lDefault) Then
            Err.Raise(vbObjectError Or 1024, , "No default value for setting with ID=" & vSettingID)
            Exit Sub
        End If

        'apply the setting

        If Me.ApplyAppSetting(vSettingID, lDefault, lCurrentSetting) Then
            Me.gSavedValues(vSettingID) = lCurrentSetting
            Me.gActiveSavers(vSettingID) = True
        End If
        Exit Sub

ErrorHandler:
        Utilities.Logger.LogError(Err.Description)
        Exit Sub
    End Sub

    'set the passed setting, returning the current setting in rCurrentSetting
    Private Function ApplyAppSetting(ByVal vSettingID As ordDMSetting, ByVal vNewSetting As Object, Optional ByRef rCurrentSetting As Object = Nothing) As Boolean
        On Error GoTo ErrorHandler

        Select Case vSettingID
            Case ordDMSetting.ordRegion
                If vNewSetting Is Nothing OrElse TypeOf vNewSetting Is CultureInfo Then
                    If rCurrentSetting Is Nothing OrElse TypeOf rCurrentSetting Is CultureInfo Then
                        If IsNothing(rCurrentSetting) Then
                            mIntl.ReApplyRegionalLocales2(vNewSetting)
                        Else
                            If Not mIntl.ApplyUSALocales2(rCurrentSetting) Then Exit Function
                        End If
                    Else
                        Exit Function
                    End If
                Else
                    Exit Function
                End If


            Case ordDMSetting.ordDMEvents
                rCurrentSetting = mDOM.GlobalEventsOn
                mDOM.GlobalEventsOn = CBool(vNewSetting)

            Case Else
                Err.Raise(vbObjectError Or 1024, , "Unhandled ID value: " & vSettingID)
                Exit Function
        End Select

        ApplyAppSetting = True

        Exit Function
ErrorHandler:
        Utilities.Logger.LogError(Err.Description)
    End Function

#End Region

#End Region


    Private Sub Class_Initialize_Renamed()
        ' While the library works, it reads and writes numbers and dates the US way and its own
        ' events are off.
        gDefaultValues(ordDMSetting.ordRegion) = New CultureInfo(mIntl.dmLocaleNameUSA)
        gDefaultValues(ordDMSetting.ordDMEvents) = False
    End Sub

    ''' <summary>
    ''' Applies the default of each setting whose flag is set, keeping what it replaced.
    ''' </summary>
    Public Sub SaveState(ByVal vFlags As Integer)
        If (vFlags And dmStateFlags.dmStateRegion) <> 0 Then StartSaver(ordDMSetting.ordRegion)
        If (vFlags And dmStateFlags.dmStateDMEvents) <> 0 Then StartSaver(ordDMSetting.ordDMEvents)
    End Sub

    ''' <summary>
    ''' Puts back what SaveState replaced, once.
    ''' </summary>
    Public Sub RestoreState()
        For vSettingID As Integer = 0 To ordDMSetting.ordMAX - 1
            If gActiveSavers(vSettingID) Then
                gActiveSavers(vSettingID) = False
                ApplyAppSetting(CType(vSettingID, ordDMSetting), gSavedValues(vSettingID))
            End If
        Next
    End Sub
End Class
