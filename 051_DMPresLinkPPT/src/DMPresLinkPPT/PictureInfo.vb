' Represents a picture graphic stored as a file at FilePath joined with Title. It hands out
' in-memory copies of the image and copies it to the clipboard as PNG so that transparency
' survives. Renaming is refused.
Imports DMLinkLib
Imports System.Windows.Forms

Namespace DMPresLinkPPT
Partial Public Class PictureInfo
    Inherits GraphicsInfo

    Public Sub New(vSourceFilePathFullName As String, vGraphicName As String, vCategory As String, vImageFileExtension As String)
        MyBase.New(vSourceFilePathFullName, vGraphicName, vCategory, vImageFileExtension)
    End Sub

    Public Overrides ReadOnly Property GraphicObject As Object
        Get
            ' The file is loaded, copied into a new Bitmap, and the loaded one is disposed, so the
            ' returned image does not keep the file locked; each read returns a new Bitmap that
            ' the caller must dispose.
            Using pic = New Drawing.Bitmap(FullPath)
                Return New Drawing.Bitmap(CType(pic, Drawing.Image))
            End Using

        End Get
    End Property

    Public Overrides ReadOnly Property FullPath As String
        Get
            Return IO.Path.Combine(FilePath, Title)
        End Get
    End Property

    Public Overrides Function CanRename() As Boolean
        Return False
    End Function

    Public Overrides Sub Copy()
        CopyImageToClipboardWithTransparency()
    End Sub


    Private Sub CopyImageToClipboardWithTransparency()
        Using memoryStream As IO.MemoryStream = New IO.MemoryStream()
            Using bmp As Drawing.Bitmap = CType(GraphicObject, Drawing.Bitmap)
                bmp.Save(memoryStream, Drawing.Imaging.ImageFormat.Png)
            End Using
            ' The bytes go under a clipboard format named "PNG", which keeps the alpha channel;
            ' True asks for the data to remain on the clipboard after the application exits.
            Clipboard.SetDataObject(New DataObject("PNG", memoryStream), True)
        End Using
    End Sub

End Class
End Namespace
