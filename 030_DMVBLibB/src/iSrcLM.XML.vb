Imports System.Globalization
Imports System.Xml.Linq

Partial Public Class iSrcLM

    ''' <summary>
    ''' Reads the landmark from its XML: a Main element whose attributes carry the fields under
    ''' their stored names (gcXML...); the chart's position rates are numbers apart by spaces. A
    ''' missing attribute leaves its field as it is.
    ''' </summary>
    Public Sub LoadXML(ByVal vXML As String)
        ' The root element of the string is passed on as the Main element without checking its
        ' name. iSrcLMs.LoadXML calls the element overload directly, once for each child Main
        ' element.
        LoadXML(XElement.Parse(vXML))
    End Sub

    Friend Sub LoadXML(ByVal vMain As XElement)
        ' Each helper returns the field's current value when the attribute is absent, so a partial
        ' element only overwrites the fields it carries. CStr gives Nothing for a missing
        ' attribute, which makes If fall back.
        Dim textOf = Function(name As String, current As String) If(CStr(vMain.Attribute(name)), current)
        Dim number = Function(name As String, current As Integer) If(vMain.Attribute(name) Is Nothing, current, CInt(vMain.Attribute(name)))
        Dim flag = Function(name As String, current As Boolean) If(vMain.Attribute(name) Is Nothing, current, CBool(vMain.Attribute(name).Value))
        FileType = number(gcXMLFileType, FileType)
        FileUID = textOf(gcXMLFileUID, FileUID)
        FileName = textOf(gcXMLFileName, FileName)
        Path = textOf(gcXMLPath, Path)
        NameConcat = textOf(gcXMLLandmark, NameConcat)
        Friendly = textOf(gcXMLFriendly, Friendly)
        DMSheetSlide = textOf(gcXMLSheetSlide, DMSheetSlide)
        AddrActual = textOf(gcXMLAddrActual, AddrActual)
        AddrAdjusted = textOf(gcXMLAddrAdjusted, AddrAdjusted)
        LastUpdate = textOf(gcXMLLastUpdate, LastUpdate)
        FileDescrip = textOf(gcXMLFileDescrip, FileDescrip)
        Text = textOf(gcXMLText, Text)
        ' Value is always read back as text: a stored "12" returns as the String "12", not a
        ' number.
        If vMain.Attribute(gcXMLValue) IsNot Nothing Then Value = vMain.Attribute(gcXMLValue).Value
        Instance = number(gcXMLInstance, Instance)
        SkipBlanks = flag(gcXMLSkipBlanks, SkipBlanks)
        SkipBlankRows = flag(gcXMLSkipBlankRows, SkipBlankRows)
        SkipBlankCols = flag(gcXMLSkipBlankCols, SkipBlankCols)
        DestType = textOf(gcXMLDestType, DestType)
        HeaderRows = number(gcXMLHeaderRows, HeaderRows)
        TableRowIndex = number(gcXMLTableRowIndex, TableRowIndex)
        TableColIndex = number(gcXMLTableColIndex, TableColIndex)
        ChartType = number(gcXMLChartType, ChartType)
        ' The invariant culture matches GetXML, so "0.5" reads the same under any regional
        ' setting.
        If vMain.Attribute(gcXMLChartAlignFixedStartRate) IsNot Nothing Then ChartAlignFixedStartRate = Single.Parse(vMain.Attribute(gcXMLChartAlignFixedStartRate).Value, CultureInfo.InvariantCulture)
        If vMain.Attribute(gcXMLChartAlignPositionRates) IsNot Nothing Then
            ' Repeated spaces are ignored: "0.1  0.5" gives {0.1, 0.5}. A present but empty
            ' attribute replaces the list with an empty one.
            ChartAlignPositionRates = vMain.Attribute(gcXMLChartAlignPositionRates).Value.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries).
                Select(Function(rate) Single.Parse(rate, CultureInfo.InvariantCulture)).ToList()
        End If
    End Sub

    ''' <summary>
    ''' The landmark as XML, in the form LoadXML reads: one Main element whose attributes carry the
    ''' fields under their stored names; fields with no value are left out.
    ''' </summary>
    Public Function GetXML() As String
        Dim main As New XElement(gcXMLMain)
        Dim put = Sub(name As String, value As Object)
                      ' Nothing and values whose text is empty are skipped. An Integer 0 still
                      ' becomes "0" and is written, and False becomes "False", so Booleans need
                      ' their own guard.
                      If value IsNot Nothing AndAlso CStr(value) <> "" Then main.SetAttributeValue(name, value)
                  End Sub
        put(gcXMLFileType, FileType)
        put(gcXMLFileUID, FileUID)
        put(gcXMLFileName, FileName)
        put(gcXMLPath, Path)
        put(gcXMLLandmark, NameConcat)
        put(gcXMLFriendly, Friendly)
        put(gcXMLSheetSlide, DMSheetSlide)
        put(gcXMLAddrActual, AddrActual)
        put(gcXMLAddrAdjusted, AddrAdjusted)
        put(gcXMLLastUpdate, LastUpdate)
        put(gcXMLFileDescrip, FileDescrip)
        put(gcXMLText, Text)
        ' Only a String Value is written; any other object in Value is not saved.
        If TypeOf Value Is String Then put(gcXMLValue, Value)
        put(gcXMLInstance, Instance)
        ' The skip flags appear only when True. A reader that finds none keeps its current field,
        ' which is False on a new iSrcLM.
        If SkipBlanks Then put(gcXMLSkipBlanks, SkipBlanks)
        If SkipBlankRows Then put(gcXMLSkipBlankRows, SkipBlankRows)
        If SkipBlankCols Then put(gcXMLSkipBlankCols, SkipBlankCols)
        put(gcXMLDestType, DestType)
        put(gcXMLHeaderRows, HeaderRows)
        put(gcXMLTableRowIndex, TableRowIndex)
        put(gcXMLTableColIndex, TableColIndex)
        put(gcXMLChartType, ChartType)
        ' A zero start rate is left out, and reading back then keeps the field's existing value.
        If ChartAlignFixedStartRate <> 0 Then put(gcXMLChartAlignFixedStartRate, ChartAlignFixedStartRate.ToString(CultureInfo.InvariantCulture))
        ' The rates are joined by single spaces in invariant form, so {0.25, 1} gives "0.25 1". An
        ' empty list yields "", which put skips.
        If ChartAlignPositionRates IsNot Nothing Then put(gcXMLChartAlignPositionRates, String.Join(" ", ChartAlignPositionRates.Select(Function(rate) rate.ToString(CultureInfo.InvariantCulture))))
        ' DisableFormatting keeps the element on one line with no added indentation.
        Return main.ToString(SaveOptions.DisableFormatting)
    End Function

End Class
