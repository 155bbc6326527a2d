''' <summary>
''' Holds private state that only code inside this module can reach.
''' </summary>
Module mCopyPaste
	Private RowInfo As Object
	Private ColInfo As Object
	Private StoredFormulas As Object
	Private StoredRangeAddress As String
	Private WkbName As String
End Module
