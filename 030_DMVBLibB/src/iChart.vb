''' <summary>
''' A chart of the chart gallery, as the chart dialogs list it: its chart object, and how it is to
''' be inserted (keeping the gallery's size or not, with values in place of links).
''' </summary>
Public Class iChart
    Public Name As String
    Public ChartObject As Object
    Public IgnoreDims As Boolean
    Public ReplaceWithValues As Boolean

    ''' <summary>
    ''' Hides the gallery chart once it has been chosen.
    ''' </summary>
    Public Sub Hide()
        If ChartObject IsNot Nothing Then ChartObject.Visible = False
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
