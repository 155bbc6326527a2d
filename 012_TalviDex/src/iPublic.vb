Public Class iPublic
    Inherits EvtaTra.ProductBase


    ''' <summary>
    ''' Errors from Terminate are swallowed so disposal always completes.
    ''' </summary>
    Protected Overrides Sub OnDispose()
        Try

            mDOM.Terminate()

        Catch
        End Try

    End Sub

End Class
