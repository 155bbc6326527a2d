Imports Microsoft.Office.Interop

Public Class iIntlXL
    ' General
    Private Const kUS As Short = 1
    ''' <summary>
    ''' Private constants, so only code inside iIntlXL can use them.
    ''' </summary>
    Private Const kLOCAL As Short = 2

    ''' <summary>
    ''' A number format in the user's separators ("#.##0,00" where the decimal is a comma) in the
    ''' US form ("#,##0.00"). Quoted text is kept as it stands.
    ''' </summary>
    Public Function NumberFormatLocalToUS(vFormat As String) As String
        Return TranslateNumberFormat(vFormat, kUS)
    End Function

    ''' <summary>
    ''' A US number format in the user's separators; the reverse of NumberFormatLocalToUS.
    ''' </summary>
    Public Function NumberFormatUSToLocal(vFormat As String) As String
        Return TranslateNumberFormat(vFormat, kLOCAL)
    End Function

    Private Function TranslateNumberFormat(vFormat As String, vTo As Short) As String
        Dim localDecimal As String = CStr(mDOM.HostApp.International(Excel.XlApplicationInternational.xlDecimalSeparator))
        Dim localThousands As String = CStr(mDOM.HostApp.International(Excel.XlApplicationInternational.xlThousandsSeparator))
        Dim fromDecimal As String = If(vTo = kUS, localDecimal, ".")
        Dim fromThousands As String = If(vTo = kUS, localThousands, ",")
        Dim toDecimal As String = If(vTo = kUS, ".", localDecimal)
        Dim toThousands As String = If(vTo = kUS, ",", localThousands)
        Dim result As New Text.StringBuilder
        Dim inQuotes As Boolean = False
        For Each c As String In If(vFormat, "").Select(Function(ch) CStr(ch))
            If c = """" Then inQuotes = Not inQuotes
            If inQuotes Then
                result.Append(c)
            ElseIf c = fromDecimal Then
                result.Append(toDecimal)
            ElseIf c = fromThousands Then
                result.Append(toThousands)
            Else
                result.Append(c)
            End If
        Next
        Return result.ToString()
    End Function
End Class
