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
End Class
