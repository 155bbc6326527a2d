' Decides whether a shape name looks like one PowerPoint generates by default, rather than one a
' user typed. Each base word in the list gets its own case-insensitive regex. The regexes are
' built once by Init, which IsDefaultName also calls on first use, and the module keeps them for
' later calls.
Imports System.Text.RegularExpressions

Namespace DMPresLinkPPT.ShapeTools
''' <summary>
''' Utility class to help determine if a shape name is a default PowerPoint name
''' (i.e., Rectangle 1, Textbox 4) or a user-specified name
''' </summary>
Public Module ShapeNamesHelper
    Private _defaultNameMatchRules As List(Of Regex)
    Private _defaultShapeNames As List(Of String) = New List(Of String) From {"Action", "Arc", "Arrow", "Block Arc", "Bubble",
       "Callout", "Chart", "Chord", "Circle", "Cloud", "Connector", "Content", "Cross", "Cube", "Curve", "Cylinder",
       "Decagon", "Diagonal", "Diamond", "Dodecagon", "Double", "Equal", "Equals", "Explosion", "FlowChart",
       "Footer", "Footnotes", "Frame", "Freeform", "Graphic", "Group", "Header", "Heart", "Heptagon", "Hexagon",
       "Ink", "Left", "Lightning", "Line", "L-Shape", "Logo", "Message", "Moon", "Octagon", "Oval", "Parallelogram",
       "Pentagon", "Picture", "Placeholder", "Plaque", "Rectangle", "Ribbon", "Right", "Round", "Scroll", "Sign",
       "Slide", "Smiley Face", "Star", "Subtitle", "Sun", "Symbol", "Table", "Teardrop", "Text box", "Textbox",
       "Title", "Trapezoid", "Triangle", "Wave"}

    Public Sub Init()
        'Initialize regexes
        If _defaultNameMatchRules Is Nothing Then
            _defaultNameMatchRules = New List(Of Regex)
            For Each shapeName In _defaultShapeNames
                ' The base word may have whole words before or after it, but the name must end in
                ' separators and then digits. For example, "Rounded Rectangle 3" matches: "Rounded
                ' " is the prefix, then "Rectangle", then " 3". Plain "Rectangle" does not match
                ' because it has no trailing number.
                Dim ruleMatchDefaultName As Regex = New Regex($"^(?:\w+\W+)*{shapeName}(?:\W+\w+)*\W+[0-9]+$", RegexOptions.IgnoreCase)
                _defaultNameMatchRules.Add(ruleMatchDefaultName)
            Next
        End If
    End Sub

    Public Function IsDefaultName(ByVal shapeName As String) As Boolean
        ' Builds the rule list on demand, so callers do not need to call Init first.
        If _defaultNameMatchRules Is Nothing OrElse _defaultNameMatchRules.Count = 0 Then
            Init()
        End If

        For Each rule In _defaultNameMatchRules
            ' Stops at the first rule that matches; a name is reported as user-specified only
            ' after every rule fails.
            If rule.IsMatch(shapeName) Then
                Return True
            End If
        Next

        Return False
    End Function
End Module
End Namespace
