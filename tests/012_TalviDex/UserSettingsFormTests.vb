Imports Microsoft.Office.Interop
Imports TalviDex
Imports Xunit

''' <summary>
''' The work under the user settings window (fUserSettings, WPF: followed through the code): the
''' copy of the settings it edits, the toggles' lists as its buttons change them, the preferences
''' file its Export writes and Import reads, and the styles its style windows give back.
''' </summary>
Public Class UserSettingsFormTests
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own Excel application,
    ''' workbook and settings, and nothing carries into the next test.
    ''' </summary>
    Private ReadOnly _excel As New Excel.Application()
    Private ReadOnly _sheet As Excel.Worksheet
    Private ReadOnly _settings As cUserSettings
    Private ReadOnly _global As New iGlobal()

    Public Sub New()
        _excel.Workbooks.Add()
        _sheet = CType(_excel.ActiveSheet, Excel.Worksheet)
        Dim ok As Boolean
        Call New iPublic().NewPublic(ok, _excel, New DMVBLibB.iVBLibPublic(), New GaldaTro.iXLLibPublic())
        _settings = New cUserSettings()
        ' ApplyLongToggle and ApplyStyleToggle find their toggle by field name on the settings
        ' stored here, so a toggle takes effect only once it is stored on them.
        mDOM.UserSettings = _settings
        ' The styles are added as Whole, Percent, Thousands, which is the order the name lists
        ' below expect; they differ only in number format, and every bTrans flag is True.
        For Each style In {("Whole", "0"), ("Percent", "0.0%"), ("Thousands", "#,##0")}
            _settings.Styles.Add(New cStyle With {.FriendlyName = style.Item1, .NumberFormat = style.Item2, .bTransFontSetting = True, .bTransFontSize = True,
                .bTransFontStyle = True, .bTransUnderline = True, .bTransFontColor = True, .bTransStrikeThrough = True, .bTransCellColor = True,
                .bTransHorizontalAlignment = True, .bTransVerticalAlignment = True, .bTransOrientation = True, .bTransIndents = True,
                .bTransShrinkToFit = True, .bTransWrapText = True, .bTransBorders = True})
        Next
    End Sub

    <Fact>
    Public Sub TheWindowEditsACopyThatLeavesTheProgramsSettingsAlone()
        _settings.MyStyleToggle1 = New cStyleToggle("Numbers", DMVBLibB.iEnum.ConstAccessLevel.UserLevel)
        _settings.MyStyleToggle1.Styles.Add(_settings.Styles.Item("Whole"))
        _settings.MyStyleToggle1.Styles.Add(_settings.Styles.Item("Percent"))
        _settings.TableStyles.Add(New cTableStyle With {.Name = "Banded", .TopRowStyle = _settings.Styles.Item("Thousands")})
        _settings.MyTableStyleToggle1 = New cTableStyleToggle("Tables")
        _settings.MyTableStyleToggle1.Styles.Add(_settings.TableStyles.Item("Banded"))

        Dim copy = _settings.Copy()
        ' Entry positions are 1-based: entry 1 is Whole, so the copy's cycle keeps only Percent.
        mUserSettingsForm.RemoveToggleEntry(copy.MyStyleToggle1, 1)
        copy.Styles.Collection.Remove("Whole")
        copy.TableStyles.Styles.Remove("Banded")

        Assert.Equal({"Percent"}, mUserSettingsForm.ToggleEntryNames(copy.MyStyleToggle1))
        ' The original cycle, style list and table styles are unchanged, so the copy has
        ' collections of its own.
        Assert.Equal({"Whole", "Percent"}, mUserSettingsForm.ToggleEntryNames(_settings.MyStyleToggle1))
        Assert.Equal(3, _settings.Styles.Count)
        Assert.NotNull(_settings.TableStyles.Item("Banded"))
        ' The copied table style is a new object, yet its top row style is the original settings'
        ' own Thousands object.
        Assert.Same(_settings.Styles.Item("Thousands"), CType(copy.MyTableStyleToggle1.Styles.Item(1), cTableStyle).TopRowStyle)
        Assert.NotSame(_settings.TableStyles.Item("Banded"), copy.MyTableStyleToggle1.Styles.Item(1))
    End Sub

    <Fact>
    Public Sub AColorCycleEditedInItsListRunsInItsNewOrder()
        Dim colors As New cLongToggle With {.Name = "Inputs"}
        For Each color In {255, 65535}
            mUserSettingsForm.AddToggleEntry(colors, color)
        Next
        mUserSettingsForm.AddToggleEntry(colors, 65280)
        ' Trace: the adds give 255, 65535, 65280; moving entry 3 up returns its new position 2,
        ' giving 255, 65280, 65535.
        Assert.Equal(2, mUserSettingsForm.MoveToggleEntry(colors, 3, True))
        ' Entry 1 is already first, so moving it up leaves it there and returns 1.
        Assert.Equal(1, mUserSettingsForm.MoveToggleEntry(colors, 1, True))
        ' Removing entry 1 drops 255, leaving 65280, 65535.
        mUserSettingsForm.RemoveToggleEntry(colors, 1)
        _settings.MyColorToggle3 = colors
        _sheet.Range("A1").Select()

        Assert.Equal({"65280", "65535"}, mUserSettingsForm.ToggleEntryNames(colors))
        ' Each apply takes the next entry and wraps after the last one: 65280, then 65535, then
        ' 65280 again.
        _global.ApplyLongToggle("MyColorToggle3")
        Assert.Equal(65280, CInt(_sheet.Range("A1").Interior.Color))
        _global.ApplyLongToggle("MyColorToggle3")
        Assert.Equal(65535, CInt(_sheet.Range("A1").Interior.Color))
        _global.ApplyLongToggle("MyColorToggle3")
        Assert.Equal(65280, CInt(_sheet.Range("A1").Interior.Color))
    End Sub

    <Fact>
    Public Sub AStyleCycleTakesAStyleOnceAndKeepsItByNameWhenMoved()
        Dim cycle As New cStyleToggle("Margins", DMVBLibB.iEnum.ConstAccessLevel.UserLevel)
        Assert.True(mUserSettingsForm.AddToggleEntry(cycle, _settings.Styles.Item("Whole")))
        Assert.True(mUserSettingsForm.AddToggleEntry(cycle, _settings.Styles.Item("Percent")))
        ' A style already in the cycle is refused: the add returns False and the cycle keeps two
        ' entries.
        Assert.False(mUserSettingsForm.AddToggleEntry(cycle, _settings.Styles.Item("Percent")))
        ' Moving entry 1 down returns its new position 2, so the order becomes Percent, Whole.
        Assert.Equal(2, mUserSettingsForm.MoveToggleEntry(cycle, 1, False))
        _settings.MyStyleToggle4 = cycle
        _sheet.Range("A1").Select()

        Assert.Equal({"Percent", "Whole"}, mUserSettingsForm.ToggleEntryNames(cycle))
        ' The entry is the settings' own style object, and it is still found by the name "Whole"
        ' after the move.
        Assert.Same(_settings.Styles.Item("Whole"), cycle.Styles.Item("Whole"))
        ' The first apply uses the first entry, Percent, which gives A1 the "0.0%" format.
        _global.ApplyStyleToggle("MyStyleToggle4")
        Assert.Equal("0.0%", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    <Fact>
    Public Sub ExportedPreferencesComeBackOnImport()
        ' A unique name keeps separate runs from sharing a file.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), "UserPreferences" & Guid.NewGuid().ToString("N") & ".xml")
        ' Every toggle, as the settings store gives them.
        For Each field In GetType(cUserSettings).GetFields().Where(Function(f) f.FieldType.Name.EndsWith("Toggle"))
            ' Each public field whose type name ends in "Toggle" gets an empty instance named
            ' after the field; Name is set late-bound through Object, so one loop serves every
            ' toggle type.
            Dim toggle As Object = Activator.CreateInstance(field.FieldType)
            toggle.Name = field.Name
            field.SetValue(_settings, toggle)
        Next
        ' The message holds its own quote characters, and these must come back unchanged.
        _settings.ErrorMsg = """n/a"""
        _settings.ZoomInterval = 15
        _settings.UndoCellMax = 750
        ' This is a reference into the style list; after import it is checked by its FriendlyName
        ' only.
        _settings.SmartFillNumbersStyle = _settings.Styles.Item("Thousands")
        _settings.MyStyleToggle2 = New cStyleToggle("Margins", DMVBLibB.iEnum.ConstAccessLevel.UserLevel)
        _settings.MyStyleToggle2.Styles.Add(_settings.Styles.Item("Percent"))
        Try
            Assert.True(mReadWrite.SaveUserSettings(_settings, file))
            Dim imported = mReadWrite.LoadUserSettings(file)

            Assert.Equal("""n/a""", imported.ErrorMsg)
            Assert.Equal(15, imported.ZoomInterval)
            Assert.Equal(750, imported.UndoCellMax)
            Assert.Equal("Thousands", imported.SmartFillNumbersStyle.FriendlyName)
            Assert.Equal({"Percent"}, mUserSettingsForm.ToggleEntryNames(imported.MyStyleToggle2))
        Finally
            ' The file is deleted whether or not the assertions pass.
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub ACreatedStyleJoinsTheStylesUnderANameNoOtherStyleHas()
        Dim copy = _settings.Copy()
        ' A style as the style window's fields give it: those of "Thousands" with another number format.
        Dim created = _settings.Styles.Item("Thousands").Copy()
        created.NumberFormat = "#,##0,,"

        created.FriendlyName = " "
        ' A blank name is refused, and nothing is added.
        Assert.False(mUserSettingsForm.PutStyle(copy.Styles.Collection, created, Nothing))
        created.FriendlyName = "percent"
        ' "percent" clashes with the existing "Percent" even though the case differs, so it is
        ' refused as well.
        Assert.False(mUserSettingsForm.PutStyle(copy.Styles.Collection, created, Nothing))
        created.FriendlyName = "Millions"
        ' With Nothing as the old style, the style counts as new and goes at the end of the list.
        Assert.True(mUserSettingsForm.PutStyle(copy.Styles.Collection, created, Nothing))

        Assert.Equal({"Whole", "Percent", "Thousands", "Millions"}, copy.Styles.GetStyleNames())
        ' Changing the created style's format left the Thousands style it was copied from as it
        ' was.
        Assert.Equal("#,##0", _settings.Styles.Item("Thousands").NumberFormat)
        Assert.Null(_settings.Styles.Item("Millions"))
    End Sub

    <Fact>
    Public Sub AnEditedStyleTakesTheOldOnesPlaceInItsCycleAndTableStyle()
        _settings.MyStyleToggle1 = New cStyleToggle("Numbers", DMVBLibB.iEnum.ConstAccessLevel.UserLevel)
        _settings.MyStyleToggle1.Styles.Add(_settings.Styles.Item("Whole"))
        _settings.MyStyleToggle1.Styles.Add(_settings.Styles.Item("Percent"))
        _settings.TableStyles.Add(New cTableStyle With {.Name = "Banded", .TopRowStyle = _settings.Styles.Item("Whole")})
        Dim copy = _settings.Copy()
        Dim old = copy.Styles.Item("Whole")
        Dim edited = old.Copy()
        edited.FriendlyName = "Whole units"
        edited.NumberFormat = "0 ""u"""

        ' Given the old style, PutStyle puts the edited one in its place, so Whole units stays
        ' first.
        Assert.True(mUserSettingsForm.PutStyle(copy.Styles.Collection, edited, old))
        ' FollowStyle then swaps the old style object for the edited one in the copy's cycle and
        ' in Banded's top row, and each keeps its place.
        mUserSettingsForm.FollowStyle(copy, old, edited)

        Assert.Equal({"Whole units", "Percent", "Thousands"}, copy.Styles.GetStyleNames())
        Assert.Equal({"Whole units", "Percent"}, mUserSettingsForm.ToggleEntryNames(copy.MyStyleToggle1))
        Assert.Same(edited, CType(copy.TableStyles.Item("Banded"), cTableStyle).TopRowStyle)
        Assert.Equal("0", _settings.Styles.Item("Whole").NumberFormat)
        ' The toggle is applied from mDOM.UserSettings, so a copy of the edited settings goes
        ' there; its first cycle entry is now Whole units.
        mDOM.UserSettings = copy.Copy()
        _sheet.Range("A1").Select()
        _global.ApplyStyleToggle("MyStyleToggle1")
        Assert.Equal("0 ""u""", CStr(_sheet.Range("A1").NumberFormat))
    End Sub

    <Fact>
    Public Sub ACapturedCellGivesItsFormatsToAnother()
        With _sheet.Range("A1")
            .NumberFormat = "0.0%"
            .Font.Bold = True
            .Font.Color = 255
            .Interior.Color = 65535
            .WrapText = True
            .HorizontalAlignment = Excel.XlHAlign.xlHAlignRight
            .Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle = Excel.XlLineStyle.xlDouble
            .Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight = Excel.XlBorderWeight.xlThick
        End With
        Dim captured As New cStyle With {.FriendlyName = "Captured"}

        ' Capture reads A1's formats into the style, and Apply writes them to C3, with no settings
        ' involved.
        captured.Capture(_sheet.Range("A1"))
        captured.Apply(_sheet.Range("C3"))

        With _sheet.Range("C3")
            Assert.Equal("0.0%", CStr(.NumberFormat))
            Assert.True(CBool(.Font.Bold))
            Assert.Equal(255, CInt(.Font.Color))
            Assert.Equal(65535, CInt(.Interior.Color))
            Assert.True(CBool(.WrapText))
            Assert.Equal(Excel.XlHAlign.xlHAlignRight, CType(CInt(.HorizontalAlignment), Excel.XlHAlign))
            Assert.Equal(Excel.XlLineStyle.xlDouble, CType(CInt(.Borders(Excel.XlBordersIndex.xlEdgeBottom).LineStyle), Excel.XlLineStyle))
            Assert.Equal(Excel.XlBorderWeight.xlThick, CType(CInt(.Borders(Excel.XlBordersIndex.xlEdgeBottom).Weight), Excel.XlBorderWeight))
            ' Only the bottom edge had a border, so C3's top edge stays without one.
            Assert.Equal(Excel.XlLineStyle.xlLineStyleNone, CType(CInt(.Borders(Excel.XlBordersIndex.xlEdgeTop).LineStyle), Excel.XlLineStyle))
        End With
    End Sub

    <Fact>
    Public Sub AnEditedTableStyleTakesTheOldOnesPlaceInItsCycle()
        _settings.TableStyles.Add(New cTableStyle With {.Name = "Banded", .TopRowStyle = _settings.Styles.Item("Thousands")})
        _settings.TableStyles.Add(New cTableStyle With {.Name = "Plain"})
        _settings.MyTableStyleToggle1 = New cTableStyleToggle("Tables")
        _settings.MyTableStyleToggle1.Styles.Add(_settings.TableStyles.Item("Banded"))
        _settings.MyTableStyleToggle1.Styles.Add(_settings.TableStyles.Item("Plain"))
        Dim copy = _settings.Copy()
        Dim old = copy.TableStyles.Item("Banded")
        ' As the table style window's OK builds it from its name and the part styles chosen.
        Dim edited As New cTableStyle("Striped", copy.Styles.Item("Percent"))

        ' While Banded is being edited, the name "plain" clashes with Plain apart from case and is
        ' refused.
        Assert.False(mUserSettingsForm.PutStyle(copy.TableStyles.Styles, New cTableStyle("plain"), old))
        Assert.True(mUserSettingsForm.PutStyle(copy.TableStyles.Styles, edited, old))
        ' Striped replaces Banded in the copy's table style cycle, so that entry's top row style
        ' is now Percent.
        mUserSettingsForm.FollowStyle(copy, old, edited)

        Assert.Equal({"Striped", "Plain"}, copy.TableStyles.GetStyleNames())
        Assert.Equal({"Striped", "Plain"}, mUserSettingsForm.ToggleEntryNames(copy.MyTableStyleToggle1))
        Assert.Same(copy.Styles.Item("Percent"), CType(copy.MyTableStyleToggle1.Styles.Item(1), cTableStyle).TopRowStyle)
        ' The original settings' cycle still lists Banded.
        Assert.Equal({"Banded", "Plain"}, mUserSettingsForm.ToggleEntryNames(_settings.MyTableStyleToggle1))
    End Sub
End Class
