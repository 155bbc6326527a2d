Imports System.Reflection
Imports System.Xml.Linq
Imports BelroRen.mdlGeneral
Imports DMInterfaces
Imports Microsoft.Office.Interop
Imports EvtaTra.Utilities.Logger
Partial Public Class iLinkedItemXL : Implements IExcelCellInfo
  Public DMWksName As String
  Public DMRangeName As String
  Private gRange As Excel.Range
  Private gParsedFmla As String
  Public ReadOnly Property ExternalAddress As String Implements IExcelCellInfo.ExternalAddress
    Get
      ' External:=True includes the workbook and sheet names, for example [Book1.xlsx]Sheet1!$A$1,
      ' instead of just $A$1.
      Return XLRange.Address(, , Excel.XlReferenceStyle.xlA1, True, Missing.Value)
    End Get
  End Property
  Public ReadOnly Property Range As Object Implements IExcelCellInfo.Range
    Get
      Return XLRange
    End Get
  End Property

  Public Function IsInRange(ByVal vRange As Object) As Boolean Implements IExcelCellInfo.IsInRange
    Try
      ' TryCast gives Nothing when vRange is not an Excel.Range. Any error is logged and reported
      ' as not in range.
      Return mDOM.oDMXLLib.iRange(False).InRange(XLRange, TryCast(vRange, Excel.Range))

    Catch ex As Exception
      LogError(ex)
      Return False
    End Try
  End Function

  Public Sub AutoColorCellIfAutoColorOnEntry() Implements IExcelCellInfo.AutoColorCellIfAutoColorOnEntry
    Try
      ' Cells are coloured only while auto-colour is switched on.
      If mDOM.oDMXLLib.iAutoColor(False).AutoColorOn Then
        mDOM.oDMXLLib.iAutoColor(False).AutoColorOnEntry(Me.Range)
      End If
    Catch ex As Exception
      LogError(ex)
    End Try
  End Sub

  ''' <summary>The cell the linked item stands in.</summary>
  Public Property XLRange As Excel.Range
    Get
      Return gRange
    End Get
    Set(value As Excel.Range)
      gRange = value
    End Set
  End Property

  Public ReadOnly Property SheetName As String Implements IExcelCellInfo.SheetName
    Get
      Return XLRange.Worksheet.Name
    End Get
  End Property

  Public ReadOnly Property CellAddress As String Implements IExcelCellInfo.CellAddress
    Get
      Return XLRange.Address(False, False)
    End Get
  End Property

  ''' <summary>The cell's column letters, for example "AB" of AB12.</summary>
  Public ReadOnly Property CellColumn As String Implements IExcelCellInfo.CellColumn
    Get
      Return CellAddress.TrimEnd("0123456789".ToCharArray())
    End Get
  End Property

  ''' <summary>The cell's text as the linked item's full text (its formula).</summary>
  Public ReadOnly Property Text As String
    Get
      Return CStr(XLRange.Formula)
    End Get
  End Property

  ''' <summary>
  ''' The cell's stored link XML. Set empty, the cell's link goes; set to the item's XML as the
  ''' link library writes it (its text and comments), its comments replace the stored ones and the
  ''' stored parts stay.
  ''' </summary>
  Public Property LinkInfo As String
    Get
      Dim lData = mStore.LinkDataForCell(XLRange, False)
      Return If(lData Is Nothing, "", lData.LinkXMLEncrypted)
    End Get
    Set(value As String)
      If String.IsNullOrEmpty(value) Then
        mStore.RemoveLinkDataForCell(XLRange)
        Return
      End If
      Dim lNew = XElement.Parse(value)
      Dim lStored = If(LinkInfo = "", lNew, XElement.Parse(LinkInfo))
      If lStored IsNot lNew Then
        lStored.Element("Itm").Elements("Comments").Remove()
        lStored.Element("Itm").Add(lNew.Element("Itm").Elements("Comments"))
      End If
      mStore.SetLinkXMLForCell(XLRange, lStored.ToString(SaveOptions.DisableFormatting))
    End Set
  End Property

  Public ReadOnly Property CellRow As String Implements IExcelCellInfo.CellRow
    Get
      Return CStr(XLRange.Row)
    End Get
  End Property
End Class
