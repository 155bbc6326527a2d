Option Strict On
Partial Public Class iColorSettingsCache
    Private gbAutoColorBelreVoFormula As Boolean
    Private gbAutoColorHyperlinks As Boolean
    Private gbAutoColorOn As Boolean
    Private gbAutoColorText As Boolean
    Private gbAutoColorDates As Boolean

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
    ''' Overridable, so a subclass can return its own context-link colour.
    ''' </summary>
    Public Overridable ReadOnly Property GetContextLinkColor As Integer
        Get
            Return gContextLinkColor
        End Get
    End Property

End Class
