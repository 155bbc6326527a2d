Option Strict On
Partial Public Class iColorSettingsCache
    ''' <summary>
    ''' These flags and the colour fields below are assigned here only during construction, so later
    ''' registry changes reach callers only through a new instance.
    ''' </summary>
    Private gbAutoColorBelreVoFormula As Boolean
    Private gbAutoColorHyperlinks As Boolean
    Private gbAutoColorOn As Boolean
    Private gbAutoColorText As Boolean
    Private gbAutoColorDates As Boolean

    ''' <summary>
    ''' Colours are kept as Integer values converted from the stored registry value, or taken from
    ''' the mConst defaults when no value is stored.
    ''' </summary>
    Private gFormulaColor As Integer
    Private gHyperlinkColor As Integer
    Private gWksLinkColor As Integer
    Private gInputColor As Integer
    Private gDummyNumberColor As Integer
    Private gPartialInputColor As Integer
    Private gWkbLinkColor As Integer
    Private gAuditableBelreVoFormulaColor As Integer
    Private gOtherBelreVoFormulaColor As Integer
    Private gContextLinkColor As Integer

    ''' <summary>
    ''' Every colour and flag field is filled in by Class_Initialize_Renamed during construction.
    ''' </summary>
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Reads the user's AutoColor settings once (the AutoColor product's values in the registry),
    ''' the defaults of mConst where the user set none; the BelreVo formulas' colours default to the
    ''' formula colour.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        ' Each line reads one value on its own through Setting, so a key that is missing falls
        ' back to its default without affecting the others.
        gbAutoColorOn = Setting(dmRegAutoColorOn, dmDefaultAutoColorOn)
        gbAutoColorHyperlinks = Setting(dmRegAutoColorHyperlinks, dmDefaultAutoColorHyperlinks)
        gbAutoColorText = Setting(dmRegAutoColorText, dmDefaultAutoColorText)
        gbAutoColorDates = Setting(dmRegAutoColorDates, dmDefaultAutoColorDates)
        gbAutoColorBelreVoFormula = Setting(dmRegAutoColorBelreVoFormula, dmDefaultAutoColorBelreVoFormula)
        gInputColor = Setting(dmRegInputColor, dmDefaultInputColor)
        gPartialInputColor = Setting(dmRegPartialInputColor, dmDefaultPartialInputColor)
        gFormulaColor = Setting(dmRegFormulaColor, dmDefaultFormulaColor)
        gHyperlinkColor = Setting(dmRegHyperlinkColor, dmDefaultHyperLinkColor)
        gWksLinkColor = Setting(dmRegWksLinkColor, dmDefaultWksLinkColor)
        gWkbLinkColor = Setting(dmRegWkbLinkColor, dmDefaultWkbLinkColor)
        gDummyNumberColor = Setting(dmRegDummyNumberColor, dmDefaultDummyNumberColor)
        gContextLinkColor = Setting(dmRegContextLinkColor, dmDefaultContextLinkColor)
        ' These two lines must stay after gFormulaColor is read, because they use it as their
        ' default; moved earlier, they would fall back to the field's initial value of 0.
        gOtherBelreVoFormulaColor = Setting(dmRegOtherBelreVoFormulaColor, gFormulaColor)
        gAuditableBelreVoFormulaColor = Setting(dmRegAuditableBelreVoFormulaColor, gFormulaColor)
    End Sub

    ''' <summary>
    ''' T is inferred from the default, so an Integer default makes the stored value convert to
    ''' Integer, and a Boolean default makes it convert to Boolean.
    ''' </summary>
    Private Shared Function Setting(Of T)(vName As String, vDefault As T) As T
        ' Every call creates a new library object and reads the named value for the AutoColor
        ' product under HKEY_CURRENT_USER.
        Dim value As Object = New DMVBLibB.iVBLibProduct().DMProductGetRegKeyValue(vName, False, dmProductNamesAutoColor, DMVBLibB.iWinAPI.HKEY_CURRENT_USER)
        ' A missing value comes back as Nothing, so the caller's default is used instead of trying
        ' a conversion.
        If value Is Nothing Then Return vDefault
        ' With the invariant culture, a stored string "255" gives 255 when T is Integer, whatever
        ' the user's locale. A value that cannot be converted makes ChangeType throw, and nothing
        ' here catches it, so the constructor fails.
        Return CType(Convert.ChangeType(value, GetType(T), Globalization.CultureInfo.InvariantCulture), T)
    End Function

    ''' <summary>
    ''' Each getter returns the value cached at construction, so reading a property never goes to
    ''' the registry again.
    ''' </summary>
    Public ReadOnly Property GetAutoColorBelreVoFormula As Boolean
        Get
            Return gbAutoColorBelreVoFormula
        End Get
    End Property

    Public ReadOnly Property GetAutocolorHyperLinks As Boolean
        Get
            Return gbAutoColorHyperlinks
        End Get
    End Property

    Public ReadOnly Property GetAutocolorText As Boolean
        Get
            Return gbAutoColorText
        End Get
    End Property

    Public ReadOnly Property GetAutocolorDates As Boolean
        Get
            Return gbAutoColorDates
        End Get
    End Property

    Public ReadOnly Property GetFormulaColor As Integer
        Get
            Return gFormulaColor
        End Get
    End Property

    Public ReadOnly Property GetHyperlinkColor As Integer
        Get
            Return gHyperlinkColor
        End Get
    End Property

    Public ReadOnly Property GetWksLinkColor As Integer
        Get
            Return gWksLinkColor
        End Get
    End Property

    Public ReadOnly Property GetInputColor As Integer
        Get
            Return gInputColor
        End Get
    End Property

    Public ReadOnly Property GetDummyNumberColor As Integer
        Get
            Return gDummyNumberColor
        End Get
    End Property

    Public ReadOnly Property GetPartialInputColor As Integer
        Get
            Return gPartialInputColor
        End Get
    End Property

    Public ReadOnly Property GetWkbLinkColor As Integer
        Get
            Return gWkbLinkColor
        End Get
    End Property

    Public ReadOnly Property GetOtherBelreVoFormulaColor As Integer
        Get
            Return gOtherBelreVoFormulaColor
        End Get
    End Property

    ''' <summary>
    ''' Overridable, so a subclass can return its own context-link colour.
    ''' </summary>
    Public Overridable ReadOnly Property GetContextLinkColor As Integer
        Get
            ' The base value is whatever was read for dmRegContextLinkColor, or
            ' dmDefaultContextLinkColor when that key is missing.
            Return gContextLinkColor
        End Get
    End Property

End Class
