' Puts logo image bytes onto a PowerPoint slide by way of the clipboard and sizes the result. The
' bytes are re-encoded as PNG, placed on the clipboard and pasted as a PNG shape, and the
' clipboard is then cleared. Each of those three steps can be swapped for a test delegate.
Imports DMUtilities
Imports System.Drawing
Imports System.IO
Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT.Logos
Public Module PasteLogoHelper
    Friend Delegate Function PasteImageDelegate(slide As PowerPoint.Slide) As PowerPoint.Shape

    Friend Function PasteLogoAsBytesThoughClipboard(logoBytesArray() As Byte, Optional slide As PowerPoint.Slide = Nothing) As PowerPoint.Shape
        Using ms As MemoryStream = New MemoryStream(logoBytesArray)

            Using msPNG As New MemoryStream
                ' Using PNG Format to get a bitmap with high fidelity
                Using image As Bitmap = New Bitmap(ms)
                    image.Save(msPNG, System.Drawing.Imaging.ImageFormat.Png)
                End Using
                Dim dataObj As New System.Windows.DataObject
                dataObj.SetData("PNG", msPNG, False)

                ' The streams are disposed right after this call and before the paste, so the
                ' clipboard must hold its own copy of the data, which the True argument requests.
                SetClipboardData(dataObj, True)
            End Using

        End Using
        Dim newImage = PasteImage(slide)
        SafeClearClipboard()

        Return newImage
    End Function

    Public Sub SetLogoDimensionsInOrder(logo As PowerPoint.Shape)
        ' Sets a fixed square of one inch, 72 points per side, whatever the image's own
        ' proportions.
        logo.Height = DMInchesToPoints2(1.0, 0)  '72
        logo.Width = DMInchesToPoints2(1.0, 0)   '72
    End Sub

#Region "internal items to make mocking easier"

    ''' <summary>
    ''' When set, tests receive the data object instead of the real clipboard getting it.
    ''' </summary>
    Friend Property TestSetClipboardDataFunction As Action(Of Windows.DataObject, Boolean) = Nothing

    Private Sub SetClipboardData(data As Windows.DataObject, copy As Boolean)
        If TestSetClipboardDataFunction IsNot Nothing Then
            TestSetClipboardDataFunction.Invoke(data, copy)
            Return
        End If
        Windows.Clipboard.SetDataObject(data, True)
    End Sub

    Friend Property TestSafeClearClipboardFunction As Action = Nothing

    Private Sub SafeClearClipboard()
        If TestSafeClearClipboardFunction IsNot Nothing Then
            TestSafeClearClipboardFunction.Invoke()
            Return
        End If
        SafeCallHelper.SafeClearClipboard()
    End Sub

    Friend Property TestPasteImageFunction As PasteImageDelegate = Nothing

    Friend ReadOnly Property PasteImage As PasteImageDelegate
        Get
            If TestPasteImageFunction IsNot Nothing Then
                Return TestPasteImageFunction
            End If
            ' Without a test delegate, pasting goes to PasteImageOnSlide.
            Return AddressOf PasteImageOnSlide
        End Get
    End Property

    Private Function PasteImageOnSlide(slide As PowerPoint.Slide) As PowerPoint.Shape
        If slide Is Nothing Then
            ' With no slide given, the slide shown in the host's active window receives the paste.
            slide = HostApp.ActiveWindow.View.Slide
        End If
        ' PasteSpecial returns a shape range, and its first item is the pasted picture.
        Return slide.Shapes.PasteSpecial(Microsoft.Office.Interop.PowerPoint.PpPasteDataType.ppPastePNG, Microsoft.Office.Core.MsoTriState.msoFalse, "", 0, "", Microsoft.Office.Core.MsoTriState.msoFalse)(1)
    End Function

#End Region

End Module
End Namespace
