Imports BelreVo.Excel
Imports DMVBLibB.iEnum
Imports DMUtilities.DMUtilities
Imports DMXLLibB.DMXLLibB
''' <summary>
''' The tool pack's global object, which the dispatcher (108) calls; it carries no state (its
''' commands are in iGlobal.Commands.vb).
''' </summary>
Public Class iGlobal

End Class
