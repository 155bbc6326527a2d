''' <summary>
''' Configures the shared smart formula spacing form for rows: it supplies the row captions, help
''' context 5 and the current row spacing values from UserSettings, and writes the user's choices
''' back. The combo boxes are zero-based, so ListIndex + 1 stores the chosen count; e.g. picking the
''' third entry saves 3. The checkbox value is stored as whether the form appears the next time the
''' command runs.
''' </summary>
Public Class fSmartFormulaRowSpacing
    Inherits VbaForms.fSmartFmlaSpacing

    Protected Overrides readonly Property FormCaption() As String
        Get
            Return "Row adjustment"
        End Get
    End Property

    Protected Overrides readonly Property LabelCaption() As String
        Get
            Return "rows"
        End Get
    End Property

    Protected Overrides readonly Property FormulaSpacing() As String
        Get
            Return UserSettings.SmartFmlaRowSpacingFmlaRows
        End Get
    End Property

    Protected Overrides readonly Property ReferenceSpacing() As String
        Get
            Return UserSettings.SmartFmlaRowSpacingReferenceRows
        End Get
    End Property

    Protected Overrides readonly Property CheckBoxCaption() As String
        Get
            Return "Show form next time you run 'Smart Formula Row Spacing'"
        End Get
    End Property

    Protected Overrides readonly Property HelpContextId() As Integer
        Get
            Return 5
        End Get
    End Property

    Protected Overrides Sub SetFormulaSpacingCheckBox()
        UserSettings.bSmartFmlaRowSpacingShow = QAchkboxShow.Value
    End Sub

    Protected Overrides Sub SetFormulaAndReferenceFields()
        UserSettings.SmartFmlaRowSpacingFmlaRows = QAcmbFormulaSpacing.ListIndex + 1
        UserSettings.SmartFmlaRowSpacingReferenceRows = QAcmbReferenceSpacing.ListIndex + 1
    End Sub
End Class
