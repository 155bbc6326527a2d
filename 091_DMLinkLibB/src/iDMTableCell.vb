Imports SDMUtilities.Models
Imports SDMUtilities
Imports EvtaTra

''' <summary>
''' A cell within an <see cref="iDMTable">iDMTable</see>
''' </summary>
''' <remarks>Interface to the native DM table cell object.</remarks>
Partial Public Class iDMTableCell
    Implements ICultureDependent

    Private gTextRange As IDMTableCellTextRange
    Private gContext As String
    Private gRowIndex As Integer
    Private gColIndex As Integer
    Private gColSpan As Integer
    Private gRowSpan As Integer
    Private gText As String
    Private gLoaded As Boolean
    Private gParentTable As iDMTable
    Private gDMStyle As iDMStyle
    Private gContextSet As Boolean

    ''' <summary>
    ''' dmvMax equals the number of slots (10) and is not a slot itself.
    ''' </summary>
    Private Enum dmCellVarValues
        dmvText = 0
        dmvSource = 1
        dmvColIndex = 2
        dmvRowIndex = 3
        dmvColSpan = 4
        dmvRowSpan = 5
        dmvLoaded = 6
        dmvStyle = 7
        dmvSuperscriptText = 8
        dmvfootnoteText = 9
        dmvMax = 10
    End Enum

#Region "Properites"
    Public Property Source As iSource

    ''' <summary>
    ''' indicates whether the cell spans more than one column. 
    ''' </summary>
    ''' <remarks>Only valid for RTF.</remarks>
    Public ReadOnly Property SpansMultipleColumns As Boolean
        Get
            '******************
            '* If the column 
            '* span is greater than 1,
            '* the cell spans multiple columns.
            '******************
            If gColSpan > 1 Then
                SpansMultipleColumns = True
            Else
                SpansMultipleColumns = False
            End If
        End Get
    End Property

    ''' <summary>
    ''' superscript text trimmed from the cell's text range.
    ''' </summary>
    Public SuperscriptText As String

    ''' <summary>
    ''' footnote text trimmed from the cell's text range.
    ''' </summary>
    Public FootnoteText As String

    ''' <summary>
    ''' Used to store strings which define the row header,
    ''' column header, page name etc.  It is used when used in
    ''' conjunction with consolidating cell values in iDMChartObject
    ''' </summary>
    Public Tag As String

    ''' <summary>
    ''' Gives writing and changing access to the gTextRange field.
    ''' </summary>
    ''' <value>
    ''' (\iInterfaces\iDMTableCell.cls).
    ''' </value>
    Public Property TextRange() As IDMTableCellTextRange
        Set(ByVal Value As IDMTableCellTextRange)
            ' This setter stores the range as given and does not strip footnotes or superscripts.
            ' SetTextRangeWithScriptInfo does that.
            gTextRange = Value
        End Set
        Get
            TextRange = gTextRange
        End Get
    End Property

    ''' <summary>
    ''' Returns text of the TextRange object associated with this
    ''' cell.
    ''' </summary>
    ''' <remarks>(\iInterfaces\iDMTableCell.cls)</remarks>
    ReadOnly Property CultureDependentContent As String Implements SDMUtilities.Models.ICultureDependent.CultureDependentContent
        Get
            ' Returns an empty string rather than Nothing when no text range is set.
            If HasTextRange Then
                Return TextRange.Text
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

#Region "Public Methods/Functions"

    ''' <summary>
    ''' Assigns a <see cref="iDMTableCellTextRange">TextRange</see> to a <see cref="iDMTableCell">DMTableCell</see> and
    ''' trims any footnotes/superscripts, storing the text in the
    ''' appropriate members of the <see cref="iDMTableCell">DMTableCell</see> object.
    ''' </summary>
    ''' <param name="range">The <see cref="iDMTableCellTextRange">TextRange</see> object to set; its spaces are trimmed with
    ''' <see cref="iDMTableCellTextRange.TrimSpaces">TrimSpaces</see></param>
    Public Sub SetTextRangeWithScriptInfo(ByVal range As IDMTableCellTextRange)
        ' If range is Nothing or any step throws, the error is logged and TextRange keeps its
        ' previous value. Steps that ran before the failure may already have changed range or the
        ' script fields.
        Try
            ' Spaces are trimmed first, so TrimRangeScripts works on the trimmed range.
            range.TrimSpaces()

            'the TrimRangeScripts mutates 'range' - it delinks the superscript and footnotes.  It
            '   returns an object that contain that superscript and footnote text that was stripped
            '   off.
            Dim scriptInfo As TextRangeScriptInfo = range.TrimRangeScripts()

            'Now, store the superscript and footnote text on our class.
            Me.FootnoteText = scriptInfo.Footnote
            ' Both fields are overwritten, not appended to, so no text from an earlier range
            ' remains after a successful call.
            Me.SuperscriptText = scriptInfo.Superscript

            'set range
            TextRange = range
        Catch ex As Exception
            Utilities.Logger.LogError(ex)
        End Try
    End Sub
#End Region


    ''' <summary>
    ''' The cell's 1-based row in its table.
    ''' </summary>
    Public ReadOnly Property RowIndex As Integer
        Get
            Return gRowIndex
        End Get
    End Property

    Public ReadOnly Property ColIndex As Integer
        Get
            Return gColIndex
        End Get
    End Property

    Public ReadOnly Property HasTextRange As Boolean
        Get
            Return gTextRange IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' What the cell's value means: the headers of its row and its column.
    ''' </summary>
    Public ReadOnly Property Context As String
        Get
            Return gContext
        End Get
    End Property

    ''' <summary>The cell's text: the text it was given, else its text range's.</summary>
    Public Property Text As String
        Get
            If gText IsNot Nothing Then Return gText
            If HasTextRange Then Return TextRange.Text
            Return ""
        End Get
        Set(value As String)
            gText = value
        End Set
    End Property

    Public ReadOnly Property Style As iDMStyle
        Get
            If gDMStyle Is Nothing Then gDMStyle = New iDMStyle
            Return gDMStyle
        End Get
    End Property

    ''' <summary>Puts the cell at a row and column of a table (both from 1); the table still has to hold it (Cell).</summary>
    Public Sub Init(vTable As iDMTable, vRowIndex As Integer, vColIndex As Integer)
        Place(vTable, vRowIndex, vColIndex)
    End Sub

    Public Property ColSpan As Integer
        Get
            Return gColSpan
        End Get
        Set(value As Integer)
            gColSpan = value
        End Set
    End Property

    Public Property RowSpan As Integer
        Get
            Return gRowSpan
        End Get
        Set(value As Integer)
            gRowSpan = value
        End Set
    End Property

    Friend Sub Place(vTable As iDMTable, vRowIndex As Integer, vColIndex As Integer)
        gParentTable = vTable
        gRowIndex = vRowIndex
        gColIndex = vColIndex
    End Sub

    Public Sub SetCellContext(ByVal vRowHeader As String, ByVal vColumnHeader As String)
        gContext = Trim(vRowHeader & " " & vColumnHeader)
        gContextSet = True
    End Sub
End Class
