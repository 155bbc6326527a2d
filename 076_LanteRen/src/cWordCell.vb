Imports VB = Microsoft.VisualBasic
Friend Class cWordCell
    ' cells in a Word Table that is to have a tabular object pasted into it
    Public Cell As Microsoft.Office.Interop.Word.Cell
    Public DMRowIdx As Integer
    Public DMColIdx As Integer
    Public MergedOut As Boolean
    Public WrapText As Boolean
    ''' <summary>
    ''' XLCell and Cell are Nothing until assigned; the constructor sets nothing.
    ''' </summary>
    Public XLCell As cXLCell
    Dim gInitialTrimText As String
    ''' <summary>
    ''' Declared Object rather than Boolean because a Boolean cannot hold the Null third state.
    ''' </summary>
    Dim gHasFootnotes As Object     ' variant; will be True, False or Null
    Public CurrencyChr As String
    Public NumFormatSuffixChr As String
    Public PercentageChr As String
    Public DecimalPlaces As Integer
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Initialize_Renamed()

    End Sub
End Class
