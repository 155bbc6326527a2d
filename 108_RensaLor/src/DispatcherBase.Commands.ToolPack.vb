Imports Microsoft.Office.Interop
Imports DMVBLibB

''' <summary>
''' The modeling tool pack's commands (Dispatcher.XLinkAndToolPack and .PassThroughs run them on
''' Excel's thread): each hands on to the tool pack (ModelingDispatcher); the window commands act on
''' the host Excel.
''' </summary>
Partial Public Class DispatcherBase

#Region " ToolPack Dispatch "

    ''' <summary>
    ''' The four arguments go to ModelingDispatcher.NewFontProperties unchanged, and its answer
    ''' comes back as it is, typed only as Object. A caller that leaves out the last two sends False
    ''' for both bold and italic.
    ''' </summary>
    Public Overridable Function NewFontProperties(ByVal vFormName As String, ByVal vRegString As String, Optional ByVal vDefBold As Boolean = False, Optional ByVal vDefItalic As Boolean = False) As Object
        Dim st As New iDMState
        NewFontProperties = ModelingDispatcher.NewFontProperties(vFormName, vRegString, vDefBold, vDefItalic)
        st.Dispose()
    End Function

    ''' <summary>
    ''' The tool pack's toolbar is its group on the ribbon: shown or hidden by the group's Visible
    ''' setting in the director (shown while it has none).
    ''' </summary>
    Public Overridable Sub ToggleToolPackToolbar()
        ' The stored Visible value flips on each call. With no value yet the result is False, so
        ' the first toggle hides the group; True gives False, and False gives True.
        Dim st As New iDMState
        Dim lGroupId As String = dmSettingPrefix & dmProductNamesToolPack
        Dim lVisible As Object = Nothing
        ' GetSetting fills lVisible by reference and leaves it Nothing when the director holds no
        ' Visible value for the group, which is the case the next line tests for.
        SettingsMgr.GetSetting(lGroupId & ".Visible", lVisible)
        SettingsMgr.SetSetting(lGroupId & ".Visible", lVisible IsNot Nothing AndAlso Not CBool(lVisible))
        ' The setting key and the ribbon control share lGroupId, so invalidating that control is
        ' what makes the ribbon read the new Visible value.
        HandlePopupUpdating(lGroupId, dmProductCodeNamesToolPack)
        st.Dispose()
    End Sub

    Public Overridable Sub ShowToolPackOptions()
        Dim st As New iDMState
        ModelingDispatcher.ShowOptions()
        st.Dispose()
    End Sub

    Public Overridable Sub ShowToolPackHelp()
        Dim st As New iDMState
        ModelingDispatcher.ShowHelp()
        st.Dispose()
    End Sub

    Public Overridable Sub RunToolPackMacro(ByVal vIndex As Object)
        Dim st As New iDMState
        ModelingDispatcher.RunMacro(vIndex)
        st.Dispose()
    End Sub

    Public Overridable Sub AddGrowthDriver()
        Dim st As New iDMState
        ModelingDispatcher.AddGrowthDriver()
        st.Dispose()
    End Sub

    Public Overridable Sub AddRatioDriver()
        Dim st As New iDMState
        ModelingDispatcher.AddRatioDriver()
        st.Dispose()
    End Sub

    Public Overridable Sub AddPriceVolumeDriver()
        Dim st As New iDMState
        ModelingDispatcher.AddPriceVolumeDriver()
        st.Dispose()
    End Sub

    Public Overridable Sub AddMarketShareDriver()
        Dim st As New iDMState
        ModelingDispatcher.AddMarketShareDriver()
        st.Dispose()
    End Sub

    Public Overridable Sub AddMultipleDriver()
        Dim st As New iDMState
        ModelingDispatcher.AddMultipleDriver()
        st.Dispose()
    End Sub

    Public Overridable Sub AddLookupTable()
        Dim st As New iDMState
        ModelingDispatcher.AddLookupTable()
        st.Dispose()
    End Sub

    Public Overridable Sub SummarizeSumParts()
        Dim st As New iDMState
        ModelingDispatcher.SummarizeSumParts()
        st.Dispose()
    End Sub

    Public Overridable Sub SumContribution()
        Dim st As New iDMState
        ModelingDispatcher.SumContribution()
        st.Dispose()
    End Sub

    Public Overridable Sub InsertCAGR()
        Dim st As New iDMState
        ModelingDispatcher.InsertCAGR()
        st.Dispose()
    End Sub

    Public Overridable Sub ConvertCAGR()
        Dim st As New iDMState
        ModelingDispatcher.ConvertCAGR()
        st.Dispose()
    End Sub

    Public Overridable Sub ReplicateModule()
        Dim st As New iDMState
        ModelingDispatcher.ReplicateModule()
        st.Dispose()
    End Sub

#End Region

#Region " Excel windows "

    ''' <summary>
    ''' Unlike the commands above, this one and the window commands below take no DM state and act
    ''' directly, through a message box or the host Excel object.
    ''' </summary>
    Public Overridable Sub ShowNotImplemented()
        MsgBox("This command is not available in this version.", MsgBoxStyle.Information, dmPlainCaption)
    End Sub

    Public Overridable Sub CancelCutCopyMode()
        ' Setting CutCopyMode to False ends any pending cut or copy in Excel, so a later paste has
        ' no source.
        HostApp.CutCopyMode = False
    End Sub

    Public Overridable Sub MaxWindow()
        ' This sets the state of the Excel application window itself, not of a workbook window
        ' inside it.
        HostApp.WindowState = Excel.XlWindowState.xlMaximized
    End Sub

    Public Overridable Function ChartIsActive() As Boolean
        ' ActiveChart is Nothing unless a chart sheet or an embedded chart is active, so the
        ' answer is True only while a chart has the focus.
        Return HostApp.ActiveChart IsNot Nothing
    End Function

    ''' <summary>
    ''' The handles of Excel's child windows whose caption holds vTitleText.
    ''' </summary>
    Public Overridable Function AppWnds(vTitleText As String) As Object
        ' This is a VB Collection, so it is one-based and holds each matching handle as an Integer
        ' rather than an IntPtr.
        Dim lWindows As New Collection
        For Each lHwnd As IntPtr In New EnumWindows(New IntPtr(HostApp.Hwnd)).Items
            ' String.Contains compares ordinally, so the match is case-sensitive, and an empty
            ' vTitleText matches every window found.
            If GetWindowCaption(lHwnd.ToInt32()).Contains(vTitleText) Then lWindows.Add(lHwnd.ToInt32())
        Next
        Return lWindows
    End Function

    Public Overridable Function GetWindowCaption(hwnd As Integer) As String
        Return oDMVBLib.iWinAPI().GetWindowCaption(hwnd)
    End Function

#End Region

End Class
