' Resolves an INDIRECT call to the range it points at. The constructor classifies the first
' argument once as either a lone cell reference or an expression and keeps its text. GetPrecedent
' then follows that classification through the application proxy, and it turns every failure into
' a logged Nothing.
Imports Microsoft.Office.Interop.Excel
Imports EvtaTra.Utilities
Imports GaldaTro.iFormula

Namespace Precedents
Public Class IndirectArrayFunctionPrecedent
    Inherits FunctionPrecedentBase

    Private Enum RefTextType
        CellAddress
        Expression
    End Enum

    ''' <summary>
    ''' The argument is read from this index, while the classification in the constructor reads
    ''' index 0 directly, so both must stay in step.
    ''' </summary>
    Const ReferenceTextParameterIndex = 0

    Private _indirectRefText As String
    Private _refTextType As RefTextType

    Friend Sub New(formulaPieces As IEnumerable(Of FmlaPiece), hostApp As Application)
        Me.New(formulaPieces, New ExcelApplicationProxy(hostApp))
    End Sub

    Friend Sub New(formulaPieces As IEnumerable(Of FmlaPiece), hostApp As ExcelApplicationProxy)
        MyBase.New(formulaPieces, hostApp)

        ' The argument pieces are split per parameter, and the first parameter is both classified
        ' and turned back into text.
        Dim indirectParamPieces As FmlaPiece()() = FunctionPiecesToParameterPieces(formulaPieces, True)

        ' A range as the only piece, as in INDIRECT(A1), means the address is the text stored in
        ' that cell. Anything else is evaluated as an expression.
        If indirectParamPieces(0).Length = 1 AndAlso indirectParamPieces(0)(0).IsRange Then
            _refTextType = RefTextType.CellAddress
        Else
            _refTextType = RefTextType.Expression
        End If

        _indirectRefText = FormulaPiecesToString(indirectParamPieces(ReferenceTextParameterIndex))
    End Sub

    Protected Overrides Function GetPrecedent() As Range
        Try
            Select Case _refTextType
                Case RefTextType.CellAddress
                    ' Two steps: fetch the referenced cell, then treat its value as the address
                    ' text. Example: INDIRECT(A1) with A1 holding "Sheet2!B3" resolves to
                    ' Range("Sheet2!B3").
                    Dim baseRange As Range = Me.ApplicationProxy.Range(_indirectRefText)

                    If baseRange IsNot Nothing Then
                        Return Me.ApplicationProxy.[Range](baseRange.Value)
                    End If

                    Exit Select
                Case RefTextType.Expression
                    ' The result of Evaluate decides the path: a Range is returned as is, and a
                    ' String is resolved again as an address. Any other result, such as a number
                    ' or an error value, falls through to Nothing.
                    Dim result As Object = Me.ApplicationProxy.Evaluate(_indirectRefText)

                    If TypeOf result Is Range Then
                        Return TryCast(result, Range)
                    ElseIf TypeOf result Is String Then
                        Return Me.ApplicationProxy.[Range](TryCast(result, String))
                    End If

                    Exit Select
            End Select
        Catch ex As Exception
            ' A bad address or a failed evaluation ends up here. The error is only logged, and the
            ' caller sees Nothing, just as for an unresolvable result.
            Logger.LogError($"Error while trying to create Range for {FunctionCall}", ex)
        End Try

        Return Nothing
    End Function

End Class
End Namespace
