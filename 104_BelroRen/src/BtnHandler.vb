Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

Public Class BtnHandler

    Private WithEvents gBtn As CommandBarButton

    Public ReadOnly Property Button() As CommandBarButton
        Get
            Return gBtn
        End Get
    End Property

    ''' <summary>
    ''' Resets the button, then drops the reference, which also detaches its events; afterwards
    ''' Button returns Nothing.
    ''' </summary>
    Public Sub StopHandling()
        'Include this sub whether the Button property should be set to Nothing.
        gBtn.Reset()
        gBtn = Nothing
    End Sub

End Class
