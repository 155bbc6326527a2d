Imports System.Runtime.CompilerServices

Namespace Global.DMUtilities
    ''' <summary>
    ''' The string helpers that the library's files import from DMUtilities.StringUtilities.
    ''' </summary>
    Public Module StringUtilities
        ''' <summary>
        ''' The text as an XML attribute value, in double quotes.
        ''' </summary>
        Public Function Quoted(vText As String) As String
            Return """" & System.Security.SecurityElement.Escape(If(vText, "")) & """"
        End Function

        <Extension>
        Public Function FileExt(vFileName As String) As String
            Return DMVBLibB.iString.FileExt(vFileName)
        End Function

        <Extension>
        Public Function StripFileExt2(vFileName As String, Optional vDelimiter As String = ".") As String
            Return DMVBLibB.iString.StripFileExt2(vFileName, vDelimiter)
        End Function
    End Module
End Namespace
