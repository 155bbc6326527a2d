Option Explicit On
Option Strict On

Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' A linked table's type as the user's table settings name it (mConst.dmTableType...): its page's
''' layout (standard, two text columns, landscape), large from the layout's column threshold on, and
''' the first column's width each type takes; the Resize Table First Column window's engine.
''' </summary>
Partial Friend Module mWordDLL

    Private ReadOnly gThreshKeys() As String = {mConst.dmRegWordTableStdThresh, mConst.dmRegWordTableTwoColThresh, mConst.dmRegWordTableLandThresh}
    Private ReadOnly gThreshKeysMac() As String = {mConst.dmRegWordTableStdThreshMAC, mConst.dmRegWordTableTwoColThreshMAC, mConst.dmRegWordTableLandThreshMAC}

    ' By table type, 1 to 6.
    Private ReadOnly gFirstColWidthKeys() As String = {mConst.dmRegWordTableStdRegWidth, mConst.dmRegWordTableTwoColRegWidth, mConst.dmRegWordTableLandRegWidth,
        mConst.dmRegWordTableStdLargeWidth, mConst.dmRegWordTableTwoColLargeWidth, mConst.dmRegWordTableLandLargeWidth}

    ''' <summary>
    ''' The table's type in the active document: a table with as many columns as its layout's
    ''' threshold, or more, is large (vLarge: whatever its columns); no threshold set, none is.
    ''' vMac reads the Mac settings.
    ''' </summary>
    Public Function TableType(vTable As Word.Table, vMac As Boolean, vLarge As Boolean) As Integer
        Dim lSetup As Word.PageSetup = mDOM.HostApp.ActiveDocument.PageSetup
        Dim lType As Integer = mConst.dmTableTypeStdReg
        If lSetup.Orientation = Word.WdOrientation.wdOrientLandscape Then
            lType = mConst.dmTableTypeLandReg
        ElseIf lSetup.TextColumns.Count > 1 Then
            lType = mConst.dmTableTypeTwoColReg
        End If
        Dim lThresh As Integer = CInt(mPL.ReadSetting(If(vMac, gThreshKeysMac, gThreshKeys)(lType - 1), Integer.MaxValue))
        If vLarge OrElse vTable.Columns.Count >= lThresh Then lType += mConst.dmTableTypeStdLarge - mConst.dmTableTypeStdReg
        Return lType
    End Function

    ''' <summary>The first column's width in inches that the user's settings give a type of table; 0 unset.</summary>
    Public Function FirstColWidthInches(vTableType As Integer) As Object
        Return mPL.ReadSetting(gFirstColWidthKeys(vTableType - 1), 0)
    End Function

    ''' <summary>The width of the active document's text column, in points (vInInches: in inches).</summary>
    Public Function ActiveTextColumnWidth(vInInches As Boolean) As Single
        Dim lWidth As Single = mDOM.HostApp.ActiveDocument.PageSetup.TextColumns.Width
        Return If(vInInches, mDOM.HostApp.PointsToInches(lWidth), lWidth)
    End Function

    ''' <summary>The table's first column fitted to its text (vAutoFit), else given the width in inches.</summary>
    Public Sub ResizeFirstColumn(vTable As Word.Table, vWidthInches As Double, vAutoFit As Boolean)
        If vAutoFit Then
            vTable.Columns(1).AutoFit()
        Else
            vTable.Columns(1).Width = mDOM.HostApp.InchesToPoints(CSng(vWidthInches))
        End If
    End Sub

End Module
