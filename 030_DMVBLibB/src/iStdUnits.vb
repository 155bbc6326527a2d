''' <summary>
''' PointsPerInch is fixed at 72, the points in one inch.
''' </summary>
Public Class iStdUnits
    Private gPixelsXPerInch As Integer
    Private gPixelsYPerInch As Integer

    Public ReadOnly Property PointsPerInch As Single = 72
End Class
