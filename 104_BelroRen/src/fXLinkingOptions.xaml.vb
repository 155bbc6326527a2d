' Shows the linking options in a dialog and saves them. At construction, Init loads each saved
' setting into its control, falling back to a default where none is saved. Double-clicking either
' colour label opens a colour chooser for that label. OK writes every control back with
' SetBasicSetting, and Cancel closes the dialog without writing. m_originalReplaceCcpState links
' Init to OK, so the cut, copy and paste takeover changes at once only when the user switched it.
Imports System.Windows
Imports System.Windows.Controls
Imports DMVBLibB
Imports EvtaTra.Utilities.ExtensionMethods

Partial Public Class fXLinkingOptions : Inherits DMVBLibB.ValidSettingCompatibleWindow

  'Reflects the state of the CCP setting when the user opened the Options form 
  Private m_originalReplaceCcpState As Boolean?

  Public Sub New(vParentWindowHandle As IntPtr)
    MyBase.New(vParentWindowHandle)

    ' This call is required by the designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call.
    Init()

  End Sub

#Region "User Interface"

  Private Sub QAlblContextLinksColor_DoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
    Try

      ' The label's brush becomes an OLE colour integer and is offered as the starting colour.
      ' Only when GetColorFromUser returns True does the value left in mClr become the new
      ' background.
      Dim mClr As Integer = QAlblContextLinksColor.Background.ToVbColor()
      If iWinAPI.GetColorFromUser(mClr) Then
        QAlblContextLinksColor.Background = System.Drawing.ColorTranslator.FromOle(mClr).ToBrush()
      End If

    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
  End Sub

  Private Sub QAlblXlinksColor_DoubleClick(sender As Object, e As Input.MouseButtonEventArgs)
    Try
      Dim mClr As Integer = QAlblXlinksColor.Background.ToVbColor()
      If iWinAPI.GetColorFromUser(mClr) Then
        QAlblXlinksColor.Background = System.Drawing.ColorTranslator.FromOle(mClr).ToBrush()
      End If
    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Saves the options; a changed choice of DM cut, copy and paste takes effect at once.
  ''' </summary>
  Private Sub QAbtnOK_Click(sender As Object, e As RoutedEventArgs)
    Try
      ' Colours are stored as the decimal text of their OLE integer, which Init reads back with
      ' Val and FromOle.
      SetBasicSetting(gcXlinksColor, CStr(QAlblXlinksColor.Background.ToVbColor()))
      SetBasicSetting(gcContextLinksColor, CStr(QAlblContextLinksColor.Background.ToVbColor()))
      ' IsChecked is a nullable Boolean, so "= True" turns an unset box into False; CStr then
      ' stores "True" or "False", the exact text Init compares with.
      SetBasicSetting(gcAutoColorOnEntry, CStr(QAchkboxAutoColorOnEntry.IsChecked = True))
      SetBasicSetting(dmRegNFSGeneral, QAtxtGeneral.Text)
      SetBasicSetting(dmRegNFSCurrency, QAtxtCurrency.Text)
      SetBasicSetting(dmRegNFSPercent, QAtxtPercent.Text)
      SetBasicSetting(dmRegNFSMultiple, QAtxtMultiple.Text)
      SetBasicSetting(dmRegReplaceNativeExcelOps, CStr(QAchkboxReplaceNative.IsChecked = True))
      ' CommandeerNativeExcelOps is set to the value just saved only when the box differs from its
      ' state at open, so the change takes effect without a restart.
      If QAchkboxReplaceNative.IsChecked <> m_originalReplaceCcpState Then CommandeerNativeExcelOps(True) = ReplaceNativeExcelOps()
    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
    ' This sits outside the Try, so the dialog closes as accepted even when a save step failed and
    ' was only logged.
    DialogResult = True
  End Sub

  Private Sub QAbtnCancel_Click(sender As Object, e As RoutedEventArgs)
    DialogResult = False
  End Sub

#End Region

  Private Const gcXlinksColor As String = "XlinksColor"
  Private Const gcContextLinksColor As String = "ContextLinksColor"
  Private Const gcAutoColorOnEntry As String = "AutoColorOnEntry"

  ''' <summary>
  ''' Shows the saved options (the number formats' defaults where none is saved).
  ''' </summary>
  Private Sub Init()
    ' With nothing saved, the default is RGB(0, 0, 255), which is blue. Val reads only a leading
    ' number, so saved text that is not numeric gives 0.
    QAlblXlinksColor.Background = System.Drawing.ColorTranslator.FromOle(CInt(Val(GetBasicSetting(gcXlinksColor, CStr(RGB(0, 0, 255)))))).ToBrush()
    QAlblContextLinksColor.Background = System.Drawing.ColorTranslator.FromOle(CInt(Val(GetBasicSetting(gcContextLinksColor, CStr(RGB(0, 128, 0)))))).ToBrush()
    QAchkboxAutoColorOnEntry.IsChecked = GetBasicSetting(gcAutoColorOnEntry, "False") = "True"
    QAtxtGeneral.Text = GetBasicSetting(dmRegNFSGeneral, dmDefaultNFSGeneral)
    QAtxtCurrency.Text = GetBasicSetting(dmRegNFSCurrency, dmDefaultNFSCurrency)
    QAtxtPercent.Text = GetBasicSetting(dmRegNFSPercent, dmDefaultNFSPercent)
    QAtxtMultiple.Text = GetBasicSetting(dmRegNFSMultiple, dmDefaultNFSMultiple)
    ' Kept for QAbtnOK_Click to tell whether the user changed the setting.
    m_originalReplaceCcpState = ReplaceNativeExcelOps()
    QAchkboxReplaceNative.IsChecked = m_originalReplaceCcpState
  End Sub


End Class
