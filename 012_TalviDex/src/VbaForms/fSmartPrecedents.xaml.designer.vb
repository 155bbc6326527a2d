Namespace VbaForms
    Partial Public Class fSmartPrecedents
        Inherits BrataRex.SmartAuditingBase

        Friend WithEvents LayoutRoot As System.Windows.Controls.Grid

        Friend WithEvents lblFormula As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel

        Friend WithEvents QAtxtFormula As System.Windows.Controls.RichTextBox

        Friend WithEvents lblText As EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel

        Friend WithEvents QAdatagridTracedCells As BrataRex.SmartAuditingDataGrid

        Private _contentLoaded As Boolean

        '''<summary>
        '''InitializeComponent
        '''</summary>
        Public Sub InitializeComponent()
            If _contentLoaded Then
                Return
            End If
            _contentLoaded = True

            Me.LayoutRoot = New System.Windows.Controls.Grid()
            Me.LayoutRoot.Name = "LayoutRoot"
            Me.LayoutRoot.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
            Me.LayoutRoot.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
            Me.LayoutRoot.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
            Me.LayoutRoot.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})

            Me.lblFormula = New EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel()
            Me.lblFormula.Name = "lblFormula"
            System.Windows.Controls.Grid.SetRow(Me.lblFormula, 0)
            Me.LayoutRoot.Children.Add(Me.lblFormula)

            Me.QAtxtFormula = New System.Windows.Controls.RichTextBox()
            Me.QAtxtFormula.Name = "QAtxtFormula"
            System.Windows.Controls.Grid.SetRow(Me.QAtxtFormula, 1)
            Me.LayoutRoot.Children.Add(Me.QAtxtFormula)

            Me.lblText = New EvtaTra.UIControls.VBCompatibleControls.CompatibleLabel()
            Me.lblText.Name = "lblText"
            System.Windows.Controls.Grid.SetRow(Me.lblText, 2)
            Me.LayoutRoot.Children.Add(Me.lblText)

            Me.QAdatagridTracedCells = New BrataRex.SmartAuditingDataGrid()
            Me.QAdatagridTracedCells.Name = "QAdatagridTracedCells"
            System.Windows.Controls.Grid.SetRow(Me.QAdatagridTracedCells, 3)
            Me.LayoutRoot.Children.Add(Me.QAdatagridTracedCells)

            Me.Content = Me.LayoutRoot
        End Sub
    End Class
End Namespace
