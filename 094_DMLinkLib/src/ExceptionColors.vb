''' <summary>
''' The colours that mark exceptions (linked items whose source failed), from the settings of the
''' add-ins that mark them: each add-in adds its settings source.
''' </summary>
Public Class ExceptionColors
    Public Shared ReadOnly Property Sources As New List(Of IExceptionColorSettings)

    ''' <summary>
    ''' The exception colours in use (OLE colours), one for each source whose colour is turned on.
    ''' </summary>
    Public Shared Function GetValidExceptionColors() As List(Of Integer)
        Return Sources.Where(Function(source) source.GetExceptionColorEnabled()).Select(Function(source) source.GetExceptionColor()).Distinct().ToList()
    End Function
End Class
