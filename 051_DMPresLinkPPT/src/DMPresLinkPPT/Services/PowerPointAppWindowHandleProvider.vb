' Gives code that asks for an IWindowHandleProvider the window handle of the PowerPoint
' application passed to the constructor.
Imports Microsoft.Office.Interop
Imports DMVBLibB.Interfaces

Namespace DMPresLinkPPT.Services
    Public Class PowerPointAppWindowHandleProvider
        Implements IWindowHandleProvider
        Private ReadOnly _hostApp As PowerPoint.Application

        Public Sub New(hostApp As PowerPoint.Application)
            _hostApp = hostApp
        End Sub

        Public Function GetWindowHandle() As Integer Implements IWindowHandleProvider.GetWindowHandle
            ' The handle is read from the application on each call, not cached.
            Return _hostApp.HWND
        End Function
    End Class
End Namespace
