Imports System.Runtime.CompilerServices
Imports System.Windows.Controls

''' <summary>
''' The text a form shows on its controls, as the Visual Basic forms set it: a text block's text,
''' a group's header, a button's or label's content.
''' </summary>
Public Module ControlTextExtensions
    <Extension>
    Public Sub SetText(vControl As System.Windows.FrameworkElement, vText As String)
        If TypeOf vControl Is TextBlock Then
            DirectCast(vControl, TextBlock).Text = vText
        ElseIf TypeOf vControl Is HeaderedContentControl Then
            DirectCast(vControl, HeaderedContentControl).Header = vText
        ElseIf TypeOf vControl Is ContentControl Then
            DirectCast(vControl, ContentControl).Content = vText
        End If
    End Sub
End Module
