Namespace DMPresLinkPPT
Partial Module mPL

    ''' <summary>
    ''' The font colour of imported Excel charts, and the fill colour of imported Excel tables
    ''' (OLE colours); dmColorUnchanged when none was stored.
    ''' </summary>
    Public Function XLChartFontColor() As Integer
        Return ColorSetting(mConst.dmRegXLChartFontColor)
    End Function

    Public Sub SetXLChartFontColor(vVal As Integer)
        SetSetting(mConst.dmRegXLChartFontColor, CStr(vVal))
    End Sub

    Public Function XLTableFillColor() As Integer
        Return ColorSetting(mConst.dmRegXLTableFillColor)
    End Function

    Public Sub SetXLTableFillColor(vVal As Integer)
        SetSetting(mConst.dmRegXLTableFillColor, CStr(vVal))
    End Sub

    ''' <summary>
    ''' The colour setting vName (such as the light or dark background defaults of Excel
    ''' pictures); dmColorUnchanged when it holds none.
    ''' </summary>
    Public Function ColorSetting(vName As String) As Integer
        Dim value As String = StrSetting(vName)
        Return If(IsNumeric(value), CInt(value), DMVBLibB.mConst.dmColorUnchanged)
    End Function

End Module
End Namespace
