' Interface with one method that returns a window handle as an Integer.
Namespace Interfaces
    Public Interface IWindowHandleProvider

        Function GetWindowHandle() As Integer

    End Interface
End Namespace
