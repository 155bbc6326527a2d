' Code-behind for a WPF settings window that owns the presentation-link options. The constructor
' builds a PptSettingsViewModel around SharePoint Online settings, makes it the DataContext and
' queues its asynchronous start-up. The rest of the code fills the picture colour combos from
' stored behaviours and resets the PresLink settings to defaults. It also checks template paths
' before use, and stops the virtual printer checkbox from turning on when no PDF printer is found.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DMLinkLib
Imports DMLinkLib.LinkHealing
Imports DMPresLinkPPT.TemplateManagers
Imports EvtaTra
Imports EvtaTra.Utilities
Imports EvtaTra.Utilities.ExtensionMethods
Imports BelreVo.Office.Productivity.Core.Clients.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Interfaces.SharePointOnline
Imports BelreVo.Office.Productivity.Core.Services
Imports BelreVo.Office.Productivity.Core.ViewModels
Imports BelreVo.Utilities.Atlas
Imports Logger = EvtaTra.Utilities.Logger

Namespace DMPresLinkPPT
Partial Public Class fPPTSettings
  Inherits DMVBLibB.ValidSettingCompatibleWindow

  Public Cancelled As Boolean
  Public Hidden As Boolean
  ''' <summary>
  ''' QAchkboxChartFontColor_Click changes the colour swatch only while this flag is True.
  ''' </summary>
  Private gEvents As Boolean

  Private ReadOnly _viewModel As VBAForms.PptSettingsViewModel

  Public Sub New()
    ' The host application's window handle goes to the base window before InitializeComponent.
    MyBase.New(CType(mDOM.HostApp.HWND, IntPtr))
    InitializeComponent()
    _viewModel = New VBAForms.PptSettingsViewModel(New SharePointOnlineSettingsViewModel(SharePointOnlineFactories.CreateOrGetTokenManager(), New DMUtilities.CustomWinformDialogWrapper(), New SharePointOnlineSettings(DMVBLibB.DefaultSettingsConnector.Instance, New DateTimeProvider())), HWnd, Nothing, Nothing)
    DataContext = _viewModel
    ' A constructor cannot await, so InitAsync is queued on the dispatcher and runs after the
    ' constructor returns.
    Dispatcher.InvokeAsync(New Func(Of Task)(AddressOf _viewModel.InitAsync))
  End Sub

#Region " Settings "

  Private Sub InitColorCombos()
    With QAcmbBackColor
      .AddItem("Preserve existing")
      .AddItem("Make transparent (remove)")
      .AddItem("Set to selected color:")
      ' The Case strings must match the items above exactly, because ListIndex is the item
      ' position. For example, "Set to selected color:" gives 2, and any unknown or empty stored
      ' value falls back to 0.
      Select Case DMPresLinkPPT.mPL.PictureBackColorBehavior
        Case "Preserve existing"
          .ListIndex = 0
        Case "Make transparent (remove)"
          .ListIndex = 1
        Case "Set to selected color:"
          .ListIndex = 2
        Case Else
          .ListIndex = 0
      End Select
    End With
    With QAcmbBorderColor
      .AddItem("Preserve existing")
      .AddItem("Make transparent (remove)")
      .AddItem("Set to selected color:")
      ' Same text-to-index mapping for the border behaviour, with the same fallback to index 0.
      Select Case DMPresLinkPPT.mPL.PictureBorderColorBehavior

        Case "Preserve existing"
          .ListIndex = 0
        Case "Make transparent (remove)"
          .ListIndex = 1
        Case "Set to selected color:"
          .ListIndex = 2
        Case Else
          .ListIndex = 0
      End Select
    End With

  End Sub

  Private Sub RestorePreslinkAndReload()

    ' The reset runs inside a Using block, so the AdminPasswordRestorer is disposed even if
    ' RestoreDefaults throws.
    Using New AdminPasswordRestorer()
      DirectCast(DMVBLibB.DefaultSettingsConnector.Instance, DMVBLibB.SettingsConnector).RestoreDefaults("RalroMex/PresLink")
    End Using

    ' After defaults are restored, Init reloads the window from the new values.
    Me.Init(False)
  End Sub

  Private Shared Function IsTemplatePathValid(ByVal vPath As String) As Boolean
    Try
      Dim uriResult As Uri = Nothing
      ' A path passes if it is a valid file path or an absolute http or https URI. An ftp URI or a
      ' relative string that is not a valid path fails both tests.
      If Not DMVBLibB.iFile.PathIsValid(vPath, False) AndAlso Not (Uri.TryCreate(vPath, UriKind.Absolute, uriResult) AndAlso
                                                                   (uriResult.Scheme = Uri.UriSchemeHttp OrElse
                                                                    uriResult.Scheme = Uri.UriSchemeHttps)) Then
        Dim errorMessage As String
        ' The message names the server or client template path when vPath equals one of them, and
        ' otherwise quotes vPath itself.
        If vPath = TemplateManager.Instance.ServerTemplatePath Then
          errorMessage = $"Unable to load the template files because the root path for updates ({TemplateManager.Instance.ServerTemplatePath}) is not valid."
        ElseIf vPath = TemplateManager.Instance.ClientTemplatePath Then
          errorMessage = $"Unable to load the template files because the local templates path ({TemplateManager.Instance.ClientTemplatePath}) is not valid."
        Else
          errorMessage = $"Unable to load the template files because the following path ({vPath}) is not valid."
        End If
        DMVBLibB.iScreen.DMMsgBox("", errorMessage,
                                  MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        Return False
      End If
      Return True
    Catch ex As Exception
      ' On an exception the path counts as invalid, and this is only logged, with no message box.
      Logger.LogError("Unable to determine if Template path is valid.")
      Return False
    End Try
  End Function

#End Region

#Region " General Options "

  Private Sub QAchkboxChartFontColor_Click() Handles QAchkboxChartFontColor.Click
    If gEvents Then
      If QAchkboxChartFontColor.Value Then
        QAlblChartFontColor.Visible = True
        ' When the box is checked, the label becomes a swatch filled with the stored
        ' non-transparent chart font colour.
        QAlblChartFontColor.BackColor = DMPresLinkPPT.mPL.XLNonTransparentChartFontColor.ToSolidColorBrush
      Else
        QAlblChartFontColor.Visible = False
      End If
    End If
  End Sub

  Private Const VirtualPrinterIsNotAvailableMessage As String =
  "Virtual printer setting cannot be turned on." & vbCrLf & "Please add the Microsoft Print to PDF printer and try again."

  Private Sub VirtualPrinterOnPreviewKeyDownHandler(sender As Object, e As KeyEventArgs)
    Try
      ' Only the Space key toggles a focused checkbox. Setting Handled stops the toggle, and
      ' IsChecked is forced back to False.
      If e.Key = Key.Space AndAlso Not IsVirtualPrinterAvailable() Then
        DirectCast(sender, CheckBox).IsChecked = False
        DMVBLibB.iScreen.DMMsgBox("", VirtualPrinterIsNotAvailableMessage, MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        e.Handled = True
      End If
    Catch ex As System.Exception
      Logger.LogError(ex.Message, ex)
    End Try
  End Sub

  Private Sub VirtualPrinterOnPreviewMouseLeftButtonDownHandler(sender As Object, e As MouseButtonEventArgs)
    Try
      ' Mouse counterpart of the key handler: the press is caught in the preview phase, before the
      ' checkbox can change its own state.
      If Not IsVirtualPrinterAvailable() Then
        DirectCast(sender, CheckBox).IsChecked = False
        DMVBLibB.iScreen.DMMsgBox("", VirtualPrinterIsNotAvailableMessage, MsgBoxStyle.OkOnly, mConst.dmPlainCaption, Nothing, 0UI)
        e.Handled = True
      End If
    Catch ex As System.Exception
      Logger.LogError(ex.Message, ex)
    End Try
  End Sub

  Private Function IsVirtualPrinterAvailable() As Boolean
    Dim pdfPrinterExists As (Boolean, Boolean) = PdfPrinterChecker.CheckPrinterInRegistry()
    ' The printer counts as available if either registry check succeeds.
    Return pdfPrinterExists.Item1 Or pdfPrinterExists.Item2
  End Function

#End Region


End Class
End Namespace
