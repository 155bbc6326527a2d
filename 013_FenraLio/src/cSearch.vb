Public Class cSearch
  Public Name As String
  Public Ors As Object
  Public Nevers As Object
  ''' <summary>
  ''' Resets both term lists to Nothing; Name is kept.
  ''' </summary>
  Public Sub Clear()
    Ors = Nothing
    Nevers = Nothing
  End Sub

End Class
