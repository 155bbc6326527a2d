' Bundles the target range and options that StyleBase.IsApplied and Apply and
' StyleToggleBase.Apply read.
Imports Microsoft.Office.Interop
Friend Class StyleInformation
    Public Range As Excel.Range
    Public ToggleIndex As Integer
    Public Orientation As cRowColumnStyleToggle.Orientation
    Public Styles As StyleBaseCollection
    Public Formats As VbaForms.fApplyStyleToTable
    Public Sub New(ByVal vRange As Excel.Range, Optional ByVal vToggleIndex As Integer = 0, Optional ByVal vOrientation As cRowColumnStyleToggle.Orientation = cRowColumnStyleToggle.Orientation.Row,
                   Optional ByVal vStyles As StyleBaseCollection = Nothing, Optional ByVal vFormats As TalviDex.VbaForms.fApplyStyleToTable = Nothing)
        Range = vRange
        ' The default 0 falls outside 1 to Count, so StyleToggleBase.Apply picks the style after
        ' the one already applied instead of a fixed position.
        ToggleIndex = vToggleIndex
        Orientation = vOrientation
        Styles = vStyles
        Formats = vFormats
    End Sub
End Class
