''' <summary>
''' Friend by default scope, so these constants are visible only inside this assembly.
''' </summary>
Friend Module mConst
    Public Const dmRegCurrencyChrs = "CurrencyChrs"

    Public Const dmPlainCaption = "Fabrikam"

End Module
