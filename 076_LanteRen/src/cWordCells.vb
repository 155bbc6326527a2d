Imports VB = Microsoft.VisualBasic
Friend Class cWordCells
    ' collection of cWordCell objects
    Dim gCollection As Collection       ' collection of cWordCell objects
    Public NumNonEmpties As Integer     ' number of non-empty objects in the collection
    Public LastNonEmptyDMCell As cWordCell  ' last non-empty cWordCell object in the collection
    Public Last As Integer              ' number of items in the collection
    Dim gCurrencyChr As String
    Dim gNumFormatSuffixChr As String
    Dim gPercentageChr As String
    Dim gDecimalPlaces As Integer
    ''' <summary>
    ''' Defaults to False, so thousands are comma-separated unless a caller sets this.
    ''' </summary>
    Public AvoidCommaSeparator As Boolean   ' don't separate thousands by comma

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Initialize_Renamed()
        ' Only the collection is created here. Last and NumNonEmpties start at zero and
        ' LastNonEmptyDMCell starts as Nothing, which matches the empty collection.
        gCollection = New Collection
    End Sub
End Class
