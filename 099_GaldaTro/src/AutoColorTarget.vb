' Describes a worksheet cell for auto-colouring: its formula, source font colour, emptiness,
' whether it holds a formula, spill state and an optional new font colour. AutoColorDirectTarget
' reads these from a live Range and pushes any FontColor assignment straight to the cell through a
' swappable applier. AutoColorVirtualTarget takes every value from its caller and only records
' FontColor. FormulaForAutoColor builds and caches the text the colouring examines, and for a cell
' filled by another cell's spill it uses the spill parent's formula.
Imports DMUtilities
Imports BelreVo.Utilities.Office.Excel
Imports Microsoft.Office.Interop.Excel

Public MustInherit Class AutoColorTarget
    Private _formula As RangeFormula

    Public Overridable Property Formula As RangeFormula
        Get
            Return _formula
        End Get
        Protected Set(value As RangeFormula)
            _formula = value
        End Set
    End Property

    Private _sourceFontColor As Integer

    Public Overridable Property SourceFontColor As Integer
        Get
            Return _sourceFontColor
        End Get
        Protected Set(value As Integer)
            _sourceFontColor = value
        End Set
    End Property

    Private _hasFormula As Boolean

    Public Overridable Property HasFormula As Boolean
        Get
            Return _hasFormula
        End Get
        Protected Set(value As Boolean)
            _hasFormula = value
        End Set
    End Property

    Private _isSourceEmpty As Boolean

    Public Overridable Property IsSourceEmpty As Boolean
        Get
            Return _isSourceEmpty
        End Get
        Protected Set(value As Boolean)
            _isSourceEmpty = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no colour has been chosen yet; setters in derived classes may also apply the
    ''' colour.
    ''' </summary>
    Private _fontColor As Integer?

    Public Overridable Property FontColor As Integer?
        Get
            Return _fontColor
        End Get
        Set(value As Integer?)
            _fontColor = value
        End Set
    End Property

    Private _cell As Range

    Public Overridable Property Cell As Range
        Get
            Return _cell
        End Get
        Protected Set(value As Range)
            _cell = value
        End Set
    End Property

    Public Overridable ReadOnly Property PrefixCharacter As String
        Get
            Return _cell.PrefixCharacter
        End Get
    End Property

    Private _hasSpill As Boolean
    Public Overridable Property HasSpill As Boolean
        Get
            Return _hasSpill
        End Get
        Protected Set(value As Boolean)
            _hasSpill = value
        End Set
    End Property

    ''' <summary>
    ''' A spill with a formula marks the cell that owns the dynamic array, and a spill without one
    ''' marks a cell filled by it; both are False when HasSpill is False.
    ''' </summary>
    Public ReadOnly Property IsSpillingParent As Boolean
        Get
            Return _hasSpill AndAlso _hasFormula
        End Get
    End Property
    Public ReadOnly Property IsSpillingChild As Boolean
        Get
            Return _hasSpill AndAlso Not _hasFormula
        End Get
    End Property

    Private _cachedFormulaForAutoColor As RangeFormula
    Public ReadOnly Property FormulaForAutoColor As RangeFormula
        Get
            ' The text is built once and then reused, so later changes to Formula or Cell do not
            ' alter it.
            If _cachedFormulaForAutoColor IsNot Nothing Then
                Return _cachedFormulaForAutoColor
            End If

            If IsSpillingChild Then
                Dim vParentCell As Range = Cell.SpillParent
                ' A spilled child has no formula of its own, so the parent's prefix character and
                ' its formula, read with fpForASMT, stand in for it.
                _cachedFormulaForAutoColor = vParentCell.PrefixCharacter + vParentCell.RetrieveRangeFormula(BelreVo.Interop.DMNative.FormulaProperty.fpForASMT)
                Return _cachedFormulaForAutoColor
            End If
            ' Otherwise the cell's own prefix character is put in front of its formula.
            _cachedFormulaForAutoColor = PrefixCharacter + Formula
            Return _cachedFormulaForAutoColor
        End Get
    End Property
End Class

Public Class AutoColorDirectTarget
    Inherits AutoColorTarget

    Public Sub New(vCell As Range)
        ' Spill state is read only when Excel supports dynamic arrays; otherwise HasSpill is
        ' False, so IsSpillingParent and IsSpillingChild are both False.
        If ExcelUtils.IsDynamicArrayAware Then
            Formula = vCell.RetrieveRangeFormula(BelreVo.Interop.DMNative.FormulaProperty.fpForASMT)
            HasSpill = vCell.HasSpill
        Else
            Formula = vCell.RetrieveRangeFormula(BelreVo.Interop.DMNative.FormulaProperty.fpNone)
            HasSpill = False
        End If

        SourceFontColor = FontColorFromCell(vCell)
        ' True when the cell's Value is Nothing, which means the cell is blank.
        IsSourceEmpty = IsNothing(vCell.Value)
        Cell = vCell
        ' HasFormula comes back from interop as Object and is cast here; together with HasSpill it
        ' decides whether the cell is a spill parent or a child.
        HasFormula = CType(vCell.HasFormula, Boolean)
    End Sub


    ''' <summary>
    ''' The cell's font colour; a cell of several colours reads as 0.
    ''' </summary>
    Private Shared Function FontColorFromCell(vCell As Range) As Integer
        Dim color As Object = vCell.Font.Color
        Return If(IsNumeric(color), CInt(color), 0)
    End Function
    ''' <summary>
    ''' When set, replaces oRange.ApplyFontColor so calls can be observed without writing to a real
    ''' cell.
    ''' </summary>
    Friend Shared Property TestFontColorApplier As iRange.FontColorApplier

    Private Shared ReadOnly Property FontColorApplier As iRange.FontColorApplier
        Get
            If TestFontColorApplier IsNot Nothing Then
                Return TestFontColorApplier
            Else
                Return AddressOf oRange.ApplyFontColor
            End If
        End Get
    End Property

    Public Overrides Property FontColor As Integer?
        Get
            Return MyBase.FontColor
        End Get
        Set(value As Integer?)
            MyBase.FontColor = value
            ' The colour is written to the cell straight after it is stored; value.Value throws on
            ' Nothing, so callers must supply a colour.
            FontColorApplier.Invoke(Cell, value.Value)
        End Set
    End Property

End Class

Public Class AutoColorVirtualTarget
    Inherits AutoColorTarget

    ''' <summary>
    ''' Reads nothing from Excel and does not check IsDynamicArrayAware, so the spill and formula
    ''' flags are exactly what the caller supplies; FontColor is only stored.
    ''' </summary>
    Public Sub New(vFormula As RangeFormula, vHasFormula As Boolean, vHasSpill As Boolean, vSourceFontColor As Integer, vSourceIsEmpty As Boolean, vCell As Range)
        Formula = vFormula
        SourceFontColor = vSourceFontColor
        IsSourceEmpty = vSourceIsEmpty
        HasFormula = vHasFormula
        Cell = vCell
        HasSpill = vHasSpill
    End Sub
End Class
