''' <summary>
''' Friend by default scope, so these constants are visible only inside this assembly.
''' </summary>
Friend Module mConst
    Public Const dmRegCurrencyChrs = "CurrencyChrs"

    Public Const dmPlainCaption = "Fabrikam"


    ''' <summary>
    ''' The message after an export, asking whether to switch to the application it went to.
    ''' </summary>
    Public Function ExportSuccessMsg(ByVal vTargetApp As String) As String
        Return "The export to " & vTargetApp & " is complete. Would you like to switch to " & vTargetApp & " now?"
    End Function
End Module
