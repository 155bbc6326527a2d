Imports VB = Microsoft.VisualBasic

Friend Class cWordTable
    ' one of these for each Word table that is to have a tabular object
    ' pasted into it
    Dim gTable As Microsoft.Office.Interop.Word.Table
    ''' <summary>
    ''' The constructor creates none of DMCells, DMRows or SkipRule, so all three are Nothing until
    ''' assigned. Callers must set them before use.
    ''' </summary>
    Public DMCells As cWordCells
    Public DMRows As cWordRows
    Dim gHasFootnotes As mConst.dmYesNoNull

    Public SkipRule As cSkipRule
    Public Large As Boolean
    Public OrigPathToRetain As String

    Public HasParensForNegativeNumbers As Boolean

    Private Sub Class_Initialize_Renamed()

    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

End Class
