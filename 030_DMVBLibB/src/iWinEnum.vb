Imports System.Drawing.Printing

''' <summary>
''' Declares no members, so the class carries no behavior of its own.
''' </summary>
Public Class iWinEnum
      
End Class
