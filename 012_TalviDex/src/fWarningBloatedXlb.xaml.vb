Imports System.Windows
Imports System.Windows.Controls

Partial Public Class fWarningBloatedXlb
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleWindow

    ''' <summary>
    ''' Only loads the XAML. Unlike the overload below, Init is never called.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub


    Public Sub New(vFileLength As Integer, vFileName As String, vXlbLocation As String)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Init(vFileLength, vFileName, vXlbLocation)
    End Sub
End Class
