''' <summary>
''' Matches any function that takes a macro name string and returns a string.
''' </summary>
Public Delegate Function RangeNameBuilder(macroName As String) As String
