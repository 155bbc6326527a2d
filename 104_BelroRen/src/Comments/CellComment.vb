' Holds one comment's text, its target cell address and its creator, and exports it by wrapping
' itself in a one-item CellComments, which adds the bold creator heading and writes the result
' into the cell's comment.
Imports DMInterfaces

Namespace Comments
    Public Class CellComment
        Implements ICreatorAwareContent

        Private _comment As String
        Public ReadOnly CellAddress As String
        Private ReadOnly _creator As String

        ''' <summary>
        ''' Takes the address as given, and the creator is the environment's current user name.
        ''' </summary>
        Public Sub New(comment As String, vCellAddress As String)
            _comment = comment
            CellAddress = vCellAddress
            _creator = DMUtilities.Globals.CurrentEnvironmentUserName
        End Sub

        Public Sub New(comment As String, vCell As Microsoft.Office.Interop.Excel.Range)
            _comment = comment
            Dim vBookOrWksName As String = ""
            ' The address comes from the range's external address with the workbook part stripped
            ' by StripWkbName; the creator here is Excel's user name, not the environment's.
            CellAddress = mDOM.oDMVBLib.iString(False).StripWkbName(vCell.Address(External:=True), vBookOrWksName, False)
            _creator = DMUtilities.Globals.ExcelApplication.CurrentUserName
        End Sub

        Public Property PieceValue As String Implements ICreatorAwareContent.PieceValue
            Get
                Return _comment
            End Get

            Set(value As String)
                _comment = value
            End Set
        End Property

        Public ReadOnly Property Creator As String Implements ICreatorAwareContent.Creator
            Get
                Return _creator
            End Get
        End Property

        Public Sub ExportToCell()
            Try
                ' Errors while building or exporting are logged, not raised to the caller.
                Dim help As New CellComments(Me)
                help.ExportToCell()
            Catch ex As Exception
                EvtaTra.Utilities.Logger.LogError(ex)
            End Try
        End Sub
    End Class
End Namespace
