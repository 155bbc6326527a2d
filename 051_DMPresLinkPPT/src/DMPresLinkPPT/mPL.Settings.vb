Imports Microsoft.Office.Interop

Namespace DMPresLinkPPT
Partial Module mPL

    ''' <summary>
    ''' The colour linked items are highlighted with (the LinkHighlightColor setting; 0 when unset).
    ''' </summary>
    Public Function LinkHighlightColor() As Integer
        Dim value = StrSetting(mConst.dmRegLinkHighlightColor)
        Return If(IsNumeric(value), CInt(value), 0)
    End Function

    ''' <summary>
    ''' Gives the presentation the user's print settings: hidden slides printed or not
    ''' (with vApplyHidden), the current slide alone or all slides (with vApplyCurrent).
    ''' </summary>
    Public Sub ApplyDefaultPrintOptions(vPres As PowerPoint.Presentation, vApplyHidden As Boolean, vApplyCurrent As Boolean)
        If vApplyHidden Then
            vPres.PrintOptions.PrintHiddenSlides = If(BoolSetting(mConst.dmRegPrintHiddenSlides, False), Microsoft.Office.Core.MsoTriState.msoTrue, Microsoft.Office.Core.MsoTriState.msoFalse)
        End If
        If vApplyCurrent Then
            vPres.PrintOptions.RangeType = If(BoolSetting(mConst.dmRegPrintCurrentSlide, False), PowerPoint.PpPrintRangeType.ppPrintCurrent, PowerPoint.PpPrintRangeType.ppPrintAll)
        End If
    End Sub
End Module
End Namespace
