' Declares the WPF application class, deriving from System.Windows.Application.
Imports DMVBLibB
Imports BelreVo.Interop.Atlas
Imports BelreVo.Interop
Imports System.Windows.Forms
Class Application
    Inherits System.Windows.Application

End Class
