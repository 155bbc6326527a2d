Imports Microsoft
Imports BrataRex.Utilities
Imports EvtaTra.Wrappers
Imports EvtaTra.UIControls.VBCompatibleControls
Partial Public Class Replicate
    Inherits CompatibleWindow

    Public SrcRange As Microsoft.Office.Interop.Excel.Range
    Public SrcRows As List(Of Integer)
    Public SumRows As List(Of Integer)
    Public NumCopies As Long
    ''' <summary>
    ''' Each of these read-only properties reads its control on every call, so it reflects the
    ''' dialog's current choice and needs the controls connected first.
    ''' </summary>
    Public ReadOnly Property Above As Boolean
        Get
            Above = QArbtnAbove.Value
        End Get
    End Property
    Public ReadOnly Property SeparateSheets As Boolean
        Get
            SeparateSheets = QArbtnSeparateSheets.Value
        End Get
    End Property
    Public ReadOnly Property UnusedDrivers As Boolean
        Get
            UnusedDrivers = QAchkboxUnusedDrivers.Value
        End Get
    End Property
    Private Const dmRegFormPrefix As String = "zzfReplicateModule_"
    Private Const dmRegCopies = "Copies"
    Private Const dmRegCopyLocation = "CopyLocation"
    Private Const dmRegBaseName = "BaseName"
    Private Const dmRegSpacerRows = "SpacerRows"
    Private Const dmRegSumCopies = "SumCopies"
    Private Const dmRegIdentifyUnused = "IdentifyUnused"
    ''' <summary>
    ''' Copies on separate sheets are named from the base name; copies on the source's sheet go
    ''' above or below it with spacer rows between them: each choice enables what it uses.
    ''' </summary>
    Private Sub QArbtnCopyLocation_Click() Handles QArbtnSeparateSheets.Click, QArbtnAbove.Click, QArbtnBelow.Click
        lblSheet.IsEnabled = SeparateSheets
        QAcmbBaseName.IsEnabled = SeparateSheets
        lblSpacerRows.IsEnabled = Not SeparateSheets
        QAcmbSpacerRows.IsEnabled = Not SeparateSheets
    End Sub

    ''' <summary>
    ''' Summing the copies asks which rows are summed (the rows list).
    ''' </summary>
    Private Sub QAchkboxSum_Click() Handles QAchkboxSum.Click
        lblRows.IsEnabled = QAchkboxSum.Value
        QAlstRows.IsEnabled = QAchkboxSum.Value
    End Sub
End Class
