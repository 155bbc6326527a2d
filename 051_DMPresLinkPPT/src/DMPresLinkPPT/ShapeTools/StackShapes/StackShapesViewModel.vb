' Holds the state of the stack dialog and performs the stacking. The direction and shapes are
' fixed at construction, which also picks a default alignment across the stacking axis and decides
' whether spacing is in centimetres or inches. Alignment and spacing can then be changed through
' validated properties. Apply moves the shapes with the stacker, aligns the rest to the first
' shape in stacked order, and wraps both steps in one undo entry.
Imports System.Collections.Generic
Imports System.Globalization
Imports DMPresLinkPPT.ShapeTools.AlignShapes
Imports BelreVo.Utilities.Atlas
Imports Microsoft.Office.Interop.PowerPoint

Namespace DMPresLinkPPT.ShapeTools.StackShapes
    Public Class StackShapesViewModel
        Inherits ViewModelBase

        Friend Const StackShapesUpTitle As String = "Stack Shapes Up"
        Friend Const StackShapesDownTitle As String = "Stack Shapes Down"
        Friend Const StackShapesLeftTitle As String = "Stack Shapes Left"
        Friend Const StackShapesRightTitle As String = "Stack Shapes Right"

        Private ReadOnly _shapesStacker As IShapesStacker
        Private ReadOnly _shapesAligner As IShapesAligner

        ''' <summary>
        ''' Fixed in the constructor; it selects both the unit label and the conversion to points.
        ''' </summary>
        Private ReadOnly _useMetricUnits As Boolean
        Private ReadOnly _selectedShapes As IReadOnlyCollection(Of Shape)
        Private ReadOnly _stackDirection As StackDirection
        Private _selectedAlignment As ShapesAlignment

        Public Sub New(shapesStacker As IShapesStacker,
                       shapesAligner As IShapesAligner,
                       selectedShapes As IReadOnlyCollection(Of Shape),
                       stackDirection As StackDirection,
                       Optional regionInfo As RegionInfo = Nothing)
            Me._shapesStacker = shapesStacker
            Me._shapesAligner = shapesAligner
            If selectedShapes Is Nothing Then Throw New ArgumentNullException(NameOf(selectedShapes))
            ' At least two shapes are needed because the first stacked shape is the alignment
            ' reference for the others.
            If selectedShapes.Count <= 1 Then Throw New ArgumentOutOfRangeException(NameOf(selectedShapes), "Selected Shapes collection must have at least 2 items.")
            Me._selectedShapes = selectedShapes

            ' IsDefined rejects integers cast to StackDirection that match no member.
            If System.Enum.IsDefined(GetType(StackDirection), stackDirection) Then
                Me._stackDirection = stackDirection
            Else
                Throw New InvalidOperationException("No stack direction value was found")
            End If

            ' Set default alignment
            If stackDirection.IsHorizontal Then
                ' Left/Right stacks align across the vertical axis by default; VB lets the
                ' constructor assign a ReadOnly auto-property.
                Me.IsAlignmentHorizontal = False
                Me._selectedAlignment = ShapesAlignment.CenterVertically
            Else
                Me.IsAlignmentHorizontal = True
                Me._selectedAlignment = ShapesAlignment.CenterHorizontally
            End If

            ' A supplied region decides the units; otherwise the current system region does.
            Me._useMetricUnits = If(regionInfo IsNot Nothing, regionInfo.IsMetric, System.Globalization.RegionInfo.CurrentRegion.IsMetric)
        End Sub

        Public ReadOnly Property WindowTitle As String
            Get
                Select Case _stackDirection
                    Case StackDirection.Up : Return StackShapesUpTitle
                    Case StackDirection.Down : Return StackShapesDownTitle
                    Case StackDirection.Left : Return StackShapesLeftTitle
                    Case StackDirection.Right : Return StackShapesRightTitle
                    Case Else : Throw New InvalidOperationException("No stack alignment value was found")
                End Select
            End Get
        End Property

        Public ReadOnly Property SpacingUnit As String
            Get
                If _useMetricUnits Then Return "cm"

                Return "in"
            End Get
        End Property

        Public ReadOnly Property IsAlignmentHorizontal As Boolean

        Public Property SelectedAlignment As ShapesAlignment
            Get
                Return _selectedAlignment
            End Get
            Set(value As ShapesAlignment)
                If System.Enum.IsDefined(GetType(ShapesAlignment), value) = False Then
                    Throw New InvalidOperationException("No shapes alignment value was found")
                End If

                Dim isDirectionHorizontal = _stackDirection.IsHorizontal()
                ' The alignment must run across the stacking axis: Left with Top passes (True vs
                ' False), Left with Right fails (True = True), and Up with Top fails (False =
                ' False).
                If (isDirectionHorizontal = value.IsVertical()) Then
                    If (isDirectionHorizontal) Then
                        Throw New InvalidOperationException("Horizontal direction (Left/Right) allows to alignment shapes by Top, Bottom or CenterVertically.")
                    Else
                        Throw New InvalidOperationException("Vertical direction (Up/Down) allows to alignment shapes by CenterHorizontally, Left or Right.")
                    End If
                End If

                ' Reached only after validation, so a rejected value leaves the field and its
                ' bindings unchanged.
                _selectedAlignment = value
                OnPropertyChanged(NameOf(SelectedAlignment))
            End Set
        End Property

        ''' <summary>
        ''' Starts at 0, so by default shapes are stacked edge to edge; held in cm or in, not
        ''' points.
        ''' </summary>
        Private _spacing As Double

        Public Property Spacing As Double
            Get
                Return _spacing
            End Get
            Set(value As Double)
                ' Zero is allowed; only negatives are refused.
                If value < 0.0 Then
                    Throw New ArgumentOutOfRangeException(NameOf(Value),
                                                           "Spacing should not have negative value")
                End If

                _spacing = value
                OnPropertyChanged(NameOf(Spacing))
            End Set
        End Property

        Public Sub Apply()
            ' Wraps the move in one undo entry named Stack Shapes. ApplyWithoutUndo catches its
            ' own errors, so EndUndo is still reached when stacking fails.
            mDOM.oDMPPTLib.IPres.BeginUndo()

            ApplyWithoutUndo()

            mDOM.oDMPPTLib.IPres.EndUndo("Stack Shapes")
        End Sub

        Friend Sub ApplyWithoutUndo()
            Try
                ' Spacing is converted from the displayed unit to points and then to Single for
                ' the stacker; ToList keeps the stacked order for the alignment step.
                Dim shapesSnapshot = _shapesStacker.Stack(_selectedShapes, _stackDirection, Convert.ToSingle(UnitsToPoints(Spacing))) _
                                                   .ToList()

                ' The first shape in stacked order is the anchor the stacker did not move, and the
                ' rest are aligned to it.
                _shapesAligner.AlignBy(shapesSnapshot.First(), shapesSnapshot.Skip(1), _selectedAlignment)
            Catch ex As Exception
                ' The failure is logged and shown but not rethrown, so the view's OK handler still
                ' closes the window.
                EvtaTra.Utilities.Logger.LogError("Failed to apply stack shapes.", ex)
                DMVBLibB.iScreen.DMMsgBox("", "Unable to stack shapes.", MsgBoxStyle.OkOnly, mConst.dmPlainCaption(), Nothing, 0)
            End Try
        End Sub

        Private Function UnitsToPoints(units As Double) As Double
            ' Non-metric regions treat the value as inches; metric ones treat it as centimetres.
            If (Not _useMetricUnits) Then Return mPPTLib.DMInchesToPoints2(units, 0)

            Return mPPTLib.DMCentimetersToPoints(units)
        End Function
    End Class
End Namespace
