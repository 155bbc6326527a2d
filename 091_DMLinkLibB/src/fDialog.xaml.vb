Imports DMUtilities
Partial Public Class fDialog
    Inherits BelreVo.Platform.Presentation.ConfirmationDialogWindow

    Public gResult As iLinkLibPublic.dmTransferOptions
    Public gOperator As String
    Public Property ExportToOccupiedCellOption() As String
        Get
            ' The setting is kept as text, so the default is the string "3", not a number.
            Return mDom.GetBasicSetting("ExportToOccupiedCellOption", CStr(3))
        End Get
        Set(ByVal value As String)
            mDom.SetBasicSetting("ExportToOccupiedCellOption", value)

        End Set
    End Property
    Public Property ReplaceTargetOnExport() As String
        Get
            ' Returns the text "False" when nothing is saved yet, so callers compare strings
            ' rather than Booleans.
            Return mDom.GetBasicSetting("ReplaceTargetOnExport", "False")
        End Get
        Set(ByVal value As String)
            mDom.SetBasicSetting("ReplaceTargetOnExport", value)
        End Set
    End Property

    ''' <summary>
    ''' Unchecks before disabling so a greyed-out box cannot still hold a remembered choice.
    ''' </summary>
    Private Sub DisableAlways()
        QAchkboxAlways.IsChecked = False
        QAchkboxAlways.IsEnabled = False
    End Sub
    Private Sub EnableAlways()
        QAchkboxAlways.IsEnabled = True
    End Sub
End Class
