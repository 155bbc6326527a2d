Imports System.Collections.ObjectModel

''' <summary>
''' The exception colours that a settings window offers, one for each settings source added.
''' </summary>
Public Class ExceptionColorsSelectorViewModel
    Public ReadOnly Property ExceptionColors As New ObservableCollection(Of ExceptionColorViewModel)

    Public Function Add(settings As IExceptionColorSettings) As ExceptionColorViewModel
        Dim colorViewModel As New ExceptionColorViewModel(New ExceptionColorModel(settings))
        ExceptionColors.Add(colorViewModel)
        Return colorViewModel
    End Function
End Class
