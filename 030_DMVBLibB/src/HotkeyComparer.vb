' Orders HotkeyModel items by their hotkey strings for a non-generic sort. Compare splits both
' space-separated hotkeys into fields, then InvertFinalResultIfNeeded applies the constructor's
' direction to GetSortResult. GetSortResult ranks by summed modifier weight and lets a
' position-by-position comparison of modifier names steer that ranking. Equal weights fall back to
' a culture-sensitive comparison of the whole strings. All per-pair data lives in instance fields
' that each Compare call overwrites, so the private steps read whatever pair was passed in last.
Imports System.Collections
Imports System.ComponentModel
Imports System.Collections.Generic

''' <summary>
''' We compare only the modifiers.
''' </summary>
Public Class HotkeyComparer
    Implements IComparer

#Region " Class Level Declarations "

    ''' <summary>
    ''' Per-call state: Compare sets it and the later steps read it, and the next Compare replaces
    ''' it.
    ''' </summary>
    Private _firstHotkey As String
    Private _secondHotkey As String
    Private _firstHotkeyMacro As HotkeyModel
    Private _secondHotkeyMacro As HotkeyModel

    ''' <summary>
    ''' Hotkeys are split on single spaces, so "Ctrl Alt F5" yields three components.
    ''' </summary>
    Private Const _delimeter As Char = " "c

    Private _firstHotkeyComponents As String()
    Private _secondHotkeyComponents As String()

    Private _firstHotkeyComponentsLength As Integer
    Private _secondHotkeyComponentsLength As Integer

    ''' <summary>
    ''' Each comparer keeps its own sort direction.
    ''' </summary>
    Private _sortDirection As ListSortDirection

#End Region

#Region " Constructors "

    Public Sub New(direction As ListSortDirection)
        _sortDirection = direction
    End Sub

#End Region

#Region " IComparer "

    ''' <summary>
    ''' Both arguments must be HotkeyModel with a non-null HotKey, otherwise DirectCast or Split
    ''' throws.
    ''' </summary>
    Public Function Compare(x As Object, y As Object) As Integer _
        Implements IComparer.Compare

        _firstHotkeyMacro = DirectCast(x, HotkeyModel)
        _secondHotkeyMacro = DirectCast(y, HotkeyModel)

        _firstHotkey = _firstHotkeyMacro.HotKey
        _secondHotkey = _secondHotkeyMacro.HotKey

        _firstHotkeyComponents = _firstHotkey.Split(_delimeter)
        _secondHotkeyComponents = _secondHotkey.Split(_delimeter)

        _firstHotkeyComponentsLength = _firstHotkeyComponents.Length
        _secondHotkeyComponentsLength = _secondHotkeyComponents.Length

        Return InvertFinalResultIfNeeded()
    End Function

    ''' <summary>
    ''' Public, but it reads the fields Compare sets, so calling it before Compare works on an old
    ''' pair or on Nothing.
    ''' </summary>
    Public Function InvertFinalResultIfNeeded() As Integer
        If _sortDirection = ListSortDirection.Descending Then
            Return -GetSortResult()
        End If
        ' Ascending
        Return GetSortResult()
    End Function

#End Region

    Private Function GetSortResult() As Integer
        Dim firstHotkeyWeight As Integer = GetHotkeyWeight(_firstHotkey)
        Dim secondHotkeyWeight As Integer = GetHotkeyWeight(_secondHotkey)

        If firstHotkeyWeight < secondHotkeyWeight Then
            ' The lighter hotkey sorts first unless the component check returns exactly 1.
            ' Example: "Ctrl Alt F5" (300) against "Shift F1" (400): "Ctrl" against "Shift"
            ' compares negative, so the result is -1.
            Return If(GetComponentsSortResult() = 1, 1, -1)
        End If
        If firstHotkeyWeight > secondHotkeyWeight Then
            ' Mirror case: the heavier hotkey sorts last unless the component check returns
            ' exactly -1.
            Return If(GetComponentsSortResult() = -1, -1, 1)
        End If
        ' Equal weights, for example "Ctrl F1" against "Ctrl F2", compare the whole strings.
        Return CompareUsingCurrentCulture(_firstHotkey, _secondHotkey)
    End Function

    Private Function GetHotkeyWeight(hotkey As String) As Integer
        Dim weight As Integer = 0
        ' Non-modifier components add 0, and an empty hotkey splits into one empty component and
        ' weighs 0. Duplicates count twice, so "Alt Alt" weighs 200.
        Dim components As String() = hotkey.Split(_delimeter)
        For Each component As String In components
            weight += GetModifierWeight(component)
        Next
        Return weight
    End Function

    ''' <summary>
    ''' Keys use the dictionary's default case-sensitive comparer, so "ctrl" weighs 0.
    ''' </summary>
    Private Shared ReadOnly _modifierWeights As New Dictionary(Of String, Integer)() _
        From {
            {"Alt", 100},
            {"Ctrl", 200},
            {"Shift", 400}
           }

    Private Function IsModifier(component As String) As Boolean
        Return _modifierWeights.ContainsKey(component)
    End Function

    Private Function GetModifierWeight(component As String) As Integer
        If IsModifier(component) Then
            Return _modifierWeights.Item(component)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' In some cases, the underlying data structure must be sorted by other
    ''' properties (columns) before sorting takes place, the results of this
    ''' sort operation must be considered just because of the stability problem.
    ''' </summary>
    Private Function GetComponentsSortResult() As Integer
        ' Only positions present in both hotkeys are checked, and extra trailing components are
        ' ignored.
        Dim min As Integer = Math.Min(_firstHotkeyComponentsLength, _secondHotkeyComponentsLength)
        For i As Integer = 0 To min - 1
            Dim firstHotkeyComponent As String = _firstHotkeyComponents(i)
            Dim secondHotkeyComponent As String = _secondHotkeyComponents(i)

            ' A position counts only when both sides hold a modifier there, and the first
            ' differing pair decides.
            If Not IsModifier(firstHotkeyComponent) OrElse Not IsModifier(secondHotkeyComponent) Then
                Continue For
            End If

            Dim componentComparison As Integer = CompareUsingCurrentCulture(firstHotkeyComponent,
                                                                            secondHotkeyComponent)
            If componentComparison <> 0 Then
                Return componentComparison
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Culture-sensitive string comparison.
    ''' </summary>
    Private Function CompareUsingCurrentCulture(first As String, second As String) As Integer
        Return String.Compare(first, second, StringComparison.CurrentCulture)
    End Function
End Class
