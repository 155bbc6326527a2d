' Holds the load flag that mDOM.Create sets once loading completes.
Imports DMUtilities

#If VBA7 Then
Imports Microsoft.Office.Interop.Excel
#End If

Module mLib

    Public gLoaded As Boolean

End Module
