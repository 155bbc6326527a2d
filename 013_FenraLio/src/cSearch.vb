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


  ''' <summary>The terms to look for, joined by "|"; Nevers are not part of it.</summary>
  Public Function GetOrString() As String
    If Ors Is Nothing Then Return ""
    Return Join(CType(Ors, Object()).Select(Function(o) CStr(o)).ToArray(), "|")
  End Function

  Public Sub SetOrString(ByVal vOrString As String)
    If vOrString = "" Then
      Ors = Nothing
    Else
      Ors = Split(vOrString, "|").Cast(Of Object).ToArray()
    End If
  End Sub
End Class
