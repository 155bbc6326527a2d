' Holds two Word Application references declared WithEvents, so handlers can attach to each one.
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic

<CLSCompliant(False)> _
Friend Class cWord

    Dim WithEvents gHighlightLinksWord As Microsoft.Office.Interop.Word.Application

    Dim WithEvents gCleanUpDocPropsWord As Microsoft.Office.Interop.Word.Application

End Class
