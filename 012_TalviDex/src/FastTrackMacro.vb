''' <summary>
''' A list of macros that are bindable as hot keys or caller taskpane.
''' DO NOT CHANGE THE ASSIGNED VALUE OF ANY MACROS.
''' If you need to add a new macro use the next number in the sequence.
''' </summary>
Public Enum FastTrackMacro
    ''' <summary>
    ''' Values run from 144 to 146, so a new macro takes 147.
    ''' </summary>
    ApplyRowStyleToggle1 = 144
	ApplyColumnStyleToggle1 = 145
	ToggleBlackFontsSetting = 146
End Enum
