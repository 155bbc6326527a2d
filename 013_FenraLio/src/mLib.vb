' Declares the text-range selection kinds and a private set of modifier-key bit masks.
Option Explicit On

Public Enum TextRangeSelectionType
    HighlightedDMTR
    SelectedDMTR
End Enum

Module mLib
    Private Enum ShiftConstants
        ShiftMask = 1
        CtrlMask = 2
        AltMask = 4
    End Enum

End Module
