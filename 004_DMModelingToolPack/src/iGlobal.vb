Imports BelreVo.Excel
Imports DMVBLibB.iEnum
Imports DMUtilities.DMUtilities
Imports DMXLLibB.DMXLLibB
''' <summary>
''' Empty class: it declares no members and carries no state.
''' </summary>
Public Class iGlobal

End Class
