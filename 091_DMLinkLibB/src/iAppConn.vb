Imports System.Text.RegularExpressions
Imports EvtaTra

Public Class iAppConn
#Region "Private methods -- only used within this class"

    ''' <summary>
    ''' Returns only the excel.exe path from a shell start string. For example,
    ''' "C:\Office12\EXCEL.EXE" /e gives C:\Office12\EXCEL.EXE, with the letter case kept as in the
    ''' input.
    ''' </summary>
    Private Shared Function GetExcelPathFromStartString(startString As String) As String
        'Match will parse the startString and extract the excel.exe path
        'based on the foll example:
        '"C:\Program Files\Microsoft Office\Office12\EXCEL.EXE" /e

        'Shell32.dll passes a string to Shellexecute that includes the 
        'full path to excel.exe, optional quotes around that path, and
        'additional parameters.
        'READ: the entirety of this comment before modifying!
        'Assumptions:
        '  1. The full path may or may not start with a quote
        '  2. If the full path starts with a quote, it must also end with a quote. 
        '  3. If the regex doesn't work, return the original string

        'the regex that captures the full pathname to excel.exe w/ or w/o closing quotes
        '  We capture anything prior to excel.exe whether or not the match is
        '  successful, because in Excel 2013 the startString begins with the excel.exe path
        '  (no preceding characters), whereas in all prior versions the first 
        '  characters include the Microsoft Office path
        '  Here's an example of the 2013 startString format:
        '"C:\PROGRA~1\MICROS~2\Office14\EXCEL.EXE" /e
        '   The full path may or may not start with a quote
        Dim m As Match = Regex.Match(startString, "^\x22?(.*excel.exe).*$", RegexOptions.IgnoreCase)
        ' The leading .* is greedy, so group 1 ends at the last excel.exe in the string. The
        ' closing quote and any switches fall into the trailing .*.
        If m.Success = True Then
            'a match guarantees the second group, which contains excel.exe and whatever comes before it
            '  this could be nothing at all, part of the path ("C:\Program Files\Microsoft" w/o quotes),
            '  ("C:\Program Files\Microsoft "Office12\EXCEL.EXE w/o leading quote)
            '  or the entire path (w/ or w/o the surrounding quotes that do not get returned)

            'return the captured path
            Return m.Groups(1).Value
        Else
            'we should always get a match, but if we don't, log a warning (not an error),
            '  and return the original string
            Utilities.Logger.LogWarning(String.Format("RegEx didn't match; returning original string: {0}", startString))
            ' The caller then gets the string with its quotes and switches still in it. A Nothing
            ' startString makes Regex.Match throw before this point.
            Return startString
        End If
    End Function

#End Region
    ''' <summary>
    ''' The Excel add-in's dispatcher (RensaLor.Dispatcher), which takes the links sent to Excel.
    ''' </summary>
    Public Function XLCOMObj() As Object
        Return CreateObject("RensaLor.Dispatcher")
    End Function
End Class
