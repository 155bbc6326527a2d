''' <summary>
''' Configures the shared smart formula spacing form for columns: it supplies the column captions,
''' help context 4 and the current column spacing values from UserSettings, and writes the user's
''' choices back. The combo boxes are zero-based, so ListIndex + 1 stores the chosen count; e.g.
''' picking the first entry saves 1. The checkbox value is stored as whether the form appears the
''' next time the command runs.
''' </summary>
Public Class fSmartFormulaColumnSpacing
    Inherits VbaForms.fSmartFmlaSpacing

    Protected Overrides readonly Property FormCaption() As String
        Get
            Return "Column adjustment"
        End Get
    End Property

    Protected Overrides readonly Property LabelCaption() As String
        Get
            Return "columns"
        End Get
    End Property

    Protected Overrides readonly Property FormulaSpacing() As String
        Get
            Return UserSettings.SmartFmlaColSpacingFmlaCols
        End Get
    End Property

    Protected Overrides readonly Property ReferenceSpacing() As String
        Get
            Return UserSettings.SmartFmlaColSpacingReferenceCols
        End Get
    End Property

    Protected Overrides readonly Property CheckBoxCaption() As String
        Get
            Return "Show form next time you run 'Smart Formula Column Spacing'"
        End Get
    End Property

    Protected Overrides readonly Property HelpContextId() As Integer
        Get
            Return 4
        End Get
    End Property

    Protected Overrides Sub SetFormulaSpacingCheckBox()
        UserSettings.bSmartFmlaColSpacingShow = QAchkboxShow.Value
    End Sub

    Protected Overrides Sub SetFormulaAndReferenceFields()
        UserSettings.SmartFmlaColSpacingFmlaCols = QAcmbFormulaSpacing.ListIndex + 1
        UserSettings.SmartFmlaColSpacingReferenceCols = QAcmbReferenceSpacing.ListIndex + 1
    End Sub
End Class
