Imports System.Windows
Imports System.Windows.Controls
Imports DMVBLibB
Imports EvtaTra.Utilities.ExtensionMethods

Partial Public Class fXLinkingOptions : Inherits DMVBLibB.ValidSettingCompatibleWindow

  'Reflects the state of the CCP setting when the user opened the Options form 
  Private m_originalReplaceCcpState As Boolean?

  ''' <summary>
  ''' The parent window handle is passed to the base window before the XAML is loaded; Init then
  ''' runs once the named controls exist.
  ''' </summary>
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

      ' The picker starts from the label's current colour. The background is replaced only when
      ' GetColorFromUser returns True, so cancelling keeps the old colour.
      Dim mClr As Integer = QAlblContextLinksColor.Background.ToVbColor()
      If iWinAPI.GetColorFromUser(mClr) Then
        QAlblContextLinksColor.Background = System.Drawing.ColorTranslator.FromOle(mClr).ToBrush()
      End If

    Catch ex As Exception
      EvtaTra.Utilities.Logger.LogError(ex)
    End Try
  End Sub

#End Region


End Class
