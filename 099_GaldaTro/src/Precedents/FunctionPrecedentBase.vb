Imports iFormula
Imports EvtaTra.Utilities
Imports Excel = Microsoft.Office.Interop.Excel

Namespace Precedents
''' <summary>
''' Base for precedents that come from one function call in a formula. Range is resolved lazily
''' through the host application and cached in _range.
''' </summary>
Public MustInherit Class FunctionPrecedentBase
    Inherits PrecedentBase

#Region "Private Variables"
    Private _FunctionCall As String
    Private _CellAddressableFunctionCall As String
    'This is ugly, hopefully temporary; this is due to poor design inherent in the base class
    'Ideally, we should make this immutable and just compute it when needed (in the getter)
    Private _range As Excel.Range = Nothing
#End Region

#Region "Constructors"
    Friend Sub New(ByVal formulaPieces As IEnumerable(Of iFormula.FmlaPiece), ByVal hostApp As ExcelApplicationProxy)
        MyBase.New(hostApp)

        _FunctionCall = iFormula.FormulaPiecesToString(formulaPieces)
        ' This overridable call runs from the constructor, before any derived constructor body.
        ' Overrides can rely only on base state; ApplicationProxy is already set by MyBase.New
        ' above.
        _CellAddressableFunctionCall = DeriveCellAddressableFunction(formulaPieces)
    End Sub
#End Region

#Region "Properties"
    Protected Friend ReadOnly Property FunctionCall As String
        Get
            Return _FunctionCall
        End Get
    End Property
    Protected Friend ReadOnly Property CellAddressableFunctionCall As String
        Get
            Return _CellAddressableFunctionCall
        End Get
    End Property
#End Region

#Region "Methods"
    Protected Overridable Function GetPrecedent() As Excel.Range
        Dim cellAddressFromFormula As String = String.Empty
        Try
            ' CELL("Address", ...) yields address text, not a Range. If evaluation throws, it is
            ' logged and the address stays empty, so the method returns Nothing.
            cellAddressFromFormula = ApplicationProxy.Evaluate($"CELL(""Address"", {CellAddressableFunctionCall})")
        Catch ex As Exception
            Logger.LogError($"Exception while evaluating ${CellAddressableFunctionCall}", ex)
        End Try

        'if cellAddressFromFormula is an address, get the Range that corresponds to 
        'that address.  Note that this technique is somewhat odd/awkward, since it would
        'almost seem more direct to simply evaluate CellAddressableFunctionCall and get
        'the resulting Range.  However the reason it is done this way is because we want
        'the precedent *alone*, but CellAddressableFunctionCall could be a dynamic array that we
        'want to be able to change (we want to be able to make it larger or smaller, etc.,
        'which can't be done if CellAddressableFunctionCall were to return a Range object).
        'So by going down the path of getting the Address, then converting the Address to a Range,
        'we get the address of the entire dynamic array, but we also get the Range object that 
        'is part of the associated <table>.  
        'Hopefully that description (while undoubtedly confusing) persuades you that this code isn't as crazy
        'as it looks.
        'This whole thing could (probably) be cleaned up at some point if Excel ever provides an 
        'an equivalent to Evaluate that returns a Range object without having to first go down the path of converting
        'the expression to an address
        Try
            If Not String.IsNullOrWhiteSpace(cellAddressFromFormula) Then
                Return ApplicationProxy.Range(cellAddressFromFormula)
            End If
        Catch ex As Exception
            Logger.LogDebug($"Exception while trying to convert {cellAddressFromFormula} into Range for function {CellAddressableFunctionCall}", ex, 3)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' By default the call text is used unchanged; overrides rewrite it into an expression that
    ''' yields a reference.
    ''' </summary>
    Protected Overridable Function DeriveCellAddressableFunction(ByVal originalFormula As IEnumerable(Of iFormula.FmlaPiece)) As String
        Return iFormula.FormulaPiecesToString(originalFormula)
    End Function
#End Region

#Region "Base Class Definition"
    Public Overrides ReadOnly Property Range As Excel.Range
        Get
            ' Only a non-Nothing result is cached, so a failed resolution is retried on every
            ' access.
            If _range Is Nothing Then
                _range = GetPrecedent()
            End If
            Return _range
        End Get
    End Property
#End Region
End Class
End Namespace
