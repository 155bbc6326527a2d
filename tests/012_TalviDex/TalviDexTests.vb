Imports Microsoft.Office.Interop
Imports Xunit

''' <summary>
''' TalviDex's macros on the stand-in Excel, loaded as the dispatcher loads a product
''' (iPublic.NewPublic with the two libraries).
''' </summary>
Public Class TalviDexTests
    ''' <summary>
    ''' There is a separate application for each test, because every test gets a new class instance.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet

    ''' <summary>
    ''' The QuickDivide and QuickMultiply defaults are both set to 10. The tests below pass their
    ''' own divisor to mMacros directly.
    ''' </summary>
    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim ok As Boolean
        Call New TalviDex.iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        Assert.True(ok)
        TalviDex.mDOM.UserSettings = New TalviDex.cUserSettings With {.QuickDivideDefaultValue = 10, .QuickMultiplyDefaultValue = 10}
    End Sub

    ''' <summary>
    ''' Each press negates every selected number: 5 becomes −5 and −3 becomes 3. A second press
    ''' brings A1 back to 5.
    ''' </summary>
    <Fact>
    Public Sub ToggleSignNegatesTheSelectedNumbersBothWays()
        _sheet.Range("A1").Value = 5
        _sheet.Range("A2").Value = -3
        _sheet.Range("A1:A2").Select()

        Call New TalviDex.iGlobal().ToggleSign()
        Assert.Equal(-5.0, CDbl(_sheet.Range("A1").Value))
        Assert.Equal(3.0, CDbl(_sheet.Range("A2").Value))

        Call New TalviDex.iGlobal().ToggleSign()
        Assert.Equal(5.0, CDbl(_sheet.Range("A1").Value))
    End Sub

    ''' <summary>
    ''' Dividing 100 by 4 gives 25, and multiplying by 4 brings the cell back to 100.
    ''' </summary>
    <Fact>
    Public Sub QuickDivideAndMultiplyWrapTheCellAndUndoEachOther()
        _sheet.Range("B1").Value = 100

        TalviDex.mMacros.QuickDivide(_sheet.Range("B1"), 4)
        Assert.Equal(25.0, CDbl(_sheet.Range("B1").Value))

        TalviDex.mMacros.QuickMultiply(_sheet.Range("B1"), 4)
        Assert.Equal(100.0, CDbl(_sheet.Range("B1").Value))
    End Sub

    ''' <summary>
    ''' QuickDivide puts brackets around the whole formula before dividing: =(A1+A2)/1000.
    ''' QuickMultiply by the same 1000 takes that wrapper off rather than adding *1000. This happens
    ''' for both cells, so B2 returns to =A1.
    ''' </summary>
    <Fact>
    Public Sub QuickMultiplyUnwrapsAFormulaThatQuickDivideWrapped()
        _sheet.Range("A1").Value = 2000
        _sheet.Range("A2").Value = 3000
        _sheet.Range("B1").Formula = "=A1+A2"
        _sheet.Range("B2").Formula = "=A1"

        TalviDex.mMacros.QuickDivide(_sheet.Range("B1:B2"), 1000)
        Assert.Equal("=(A1+A2)/1000", CStr(_sheet.Range("B1").Formula))

        TalviDex.mMacros.QuickMultiply(_sheet.Range("B1:B2"), 1000)
        Assert.Equal("=A1+A2", CStr(_sheet.Range("B1").Formula))
        Assert.Equal("=A1", CStr(_sheet.Range("B2").Formula))
    End Sub

    ''' <summary>
    ''' The first call raises only the trailing "(1)", and A6 has no marker, so it keeps no
    ''' superscript. A second call on A5 turns the superscript off.
    ''' </summary>
    <Fact>
    Public Sub FootnoteSuperscriptRaisesATrailingMarkerAndTogglesItOff()
        _sheet.Range("A5").Value = "Revenue (1)"
        _sheet.Range("A6").Value = "Revenue"

        TalviDex.mMacros.FootnoteSuperscript(_sheet.Range("A5"))
        TalviDex.mMacros.FootnoteSuperscript(_sheet.Range("A6"))
        Assert.True(CBool(_sheet.Range("A5").Font.Superscript))
        Assert.False(CBool(_sheet.Range("A6").Font.Superscript))

        TalviDex.mMacros.FootnoteSuperscript(_sheet.Range("A5"))
        Assert.False(CBool(_sheet.Range("A5").Font.Superscript))
    End Sub

    ''' <summary>
    ''' In "Revenue (1)", the indexes run from the space before the marker (7) to the closing
    ''' bracket (10). In "Revenue 1:", only the space and the 1 are taken (7 and 8), not the colon.
    ''' "1)" has no opening bracket, so nothing is marked.
    ''' </summary>
    <Fact>
    Public Sub TheFootnoteMarkerIsTheTrailingNumberWithItsBracketsButNotAColon()
        Assert.Equal({7, 8, 9, 10}, TalviDex.FootnoteSuperscriptOperations.FindIndexesToSuperscript("Revenue (1)").ToArray())
        Assert.Equal({7, 8}, TalviDex.FootnoteSuperscriptOperations.FindIndexesToSuperscript("Revenue 1:").ToArray())
        Assert.Empty(TalviDex.FootnoteSuperscriptOperations.FindIndexesToSuperscript("Revenue 1)"))
    End Sub

    ''' <summary>
    ''' Nothing gives an empty result. When the marker opens the text there is no space before it,
    ''' so "1:" marks only index 0.
    ''' </summary>
    <Fact>
    Public Sub AnEmptyCellOrAMarkerThatStartsTheTextIsAnsweredWithoutFailing()
        Assert.Empty(TalviDex.FootnoteSuperscriptOperations.FindIndexesToSuperscript(Nothing))
        Assert.Equal({0}, TalviDex.FootnoteSuperscriptOperations.FindIndexesToSuperscript("1:").ToArray())
    End Sub
End Class
