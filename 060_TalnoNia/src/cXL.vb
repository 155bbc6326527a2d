' Declares an event-capable Excel application field and a flag.
Imports Microsoft.Office.Interop

Friend Class cXL
    Private WithEvents gApp As Excel.Application
    Private gEvents As Boolean
End Class
