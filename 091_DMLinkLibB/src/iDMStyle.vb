Partial Public Class iDMStyle
    ''' <summary>
    ''' Marks an undefined value. It lies outside the range of every enum declared in this class.
    ''' </summary>
    Private Const gcStyleUndefined As Integer = -1337
    ''' <summary>
    ''' Holds a two-dimensional Object array built by Class_Initialize_Renamed: one row per
    ''' dmStyleComponentType value (0 to 10) and columns 0 to 2, of which only columns 1 and 2 are
    ''' used. Because it is typed Object, every index into it is late-bound, and it is Nothing until
    ''' the constructor runs.
    ''' </summary>
    Private gStyleVar As Object

    ''' <summary>
    ''' None is 0, so it is the default for an unset variable of this type.
    ''' </summary>
    Public Enum dmStyleUnderlineType
        dmUnderlineNone = 0
        dmUnderlineSingle = 1
        dmUnderlineDouble = 2
        ''' <summary>
        ''' An alias with the same value as dmUnderlineSingle (1), so a value read back through
        ''' Underline cannot tell which name was used to set it.
        ''' </summary>
        dmStyleUnderlineSingle = dmUnderlineSingle
    End Enum

    Public Enum dmStyleNumberType
        dmNumberTypeGeneral = 0     'move numeric strings on decimals
        dmNumberTypeCurrency = 1
        dmNumberTypePercent = 2
        dmNumberTypeMultiple = 3
        dmNumberTypeDate = 4
        dmNumberTypeYearOnly = 5
        dmNumberTypebp = 6
        dmCurrency = dmNumberTypeCurrency
        dmPercent = dmNumberTypePercent
        ''' <summary>
        ''' dmDate equals dmNumberTypeYearOnly (5), not dmNumberTypeDate (4). It is dmFullDate and
        ''' dmStyleNumberTypeDate that carry 4, so setting NumberType to dmDate stores 5.
        ''' </summary>
        dmDate = dmNumberTypeYearOnly
        dmFullDate = dmNumberTypeDate
        dmStyleNumberTypeCurrency = dmNumberTypeCurrency
        dmStyleNumberTypePercent = dmNumberTypePercent
        dmStyleNumberTypeDate = dmNumberTypeDate
        dmStyleNumberTypeYear = dmNumberTypeYearOnly
    End Enum

    ''' <summary>
    ''' Left is 0, so Left is the default for an unset variable of this type.
    ''' </summary>
    Public Enum dmStyleAlignHorizontalType
        dmAlignHorizontalLeft = 0
        dmAlignHorizontalCenter = 1
        dmAlignHorizontalRight = 2
        dmAlignHorizontalCenterAcrossSelection = 3
        dmAlignHorizontalJustify = 4
        dmStyleAlignHorizontalLeft = dmAlignHorizontalLeft
        dmStyleAlignHorizontalCenter = dmAlignHorizontalCenter
        dmStyleAlignHorizontalRight = dmAlignHorizontalRight
    End Enum

    ''' <summary>
    ''' Bottom, not Top, is 0, so Bottom is the default for an unset variable of this type.
    ''' </summary>
    Public Enum dmStyleAlignVerticalType
        dmAlignVerticalBottom = 0
        dmAlignVerticalTop = 1
        dmAlignVerticalCenter = 2
        dmStyleAlignVerticalBottom = dmAlignVerticalBottom
        dmStyleAlignVerticalTop = dmAlignVerticalTop
        ''' <summary>
        ''' Middle has the same value as Center (2), so the two names are interchangeable.
        ''' </summary>
        dmStyleAlignVerticalMiddle = dmAlignVerticalCenter
    End Enum

    ''' <summary>
    ''' dmStyleComponentMax equals the number of components (11) and is not a component itself.
    ''' </summary>
    Private Enum dmStyleComponentType
        ''' <summary>
        ''' Each value is also the row index into gStyleVar. Renumbering a member moves its row. A
        ''' new component has to go below dmStyleComponentMax, and Max has to rise with it, because
        ''' Max sizes the array and bounds the initialising loop.
        ''' </summary>
        dmStyleComponentUnderline = 0
        dmStyleComponentBold = 1
        dmStyleComponentItalic = 2
        dmStyleComponentSuperscript = 3
        dmStyleComponentAlignHorizontal = 4
        dmStyleComponentAlignVertical = 5
        dmStyleComponentNumberType = 6
        dmStyleComponentIsNegative = 7
        dmStyleComponentIsNumeric = 8
        dmStyleComponentDecimalPlaces = 9
        dmStyleComponentNumberTypeChar = 10
        dmStyleComponentMax = 11
    End Enum

    ''' <summary>
    ''' These indices start at 1, not 0.
    ''' </summary>
    Private Enum dmVarIndexType
        ''' <summary>
        ''' The array's second dimension runs 0 to 2, so column 0 exists but is never written or
        ''' read.
        ''' </summary>
        dmVarIndexHasComponent = 1
        dmVarIndexComponentValue = 2
    End Enum

    ''' <summary>
    ''' Has to run before any property is touched. Every accessor indexes gStyleVar, which stays
    ''' Nothing until Class_Initialize_Renamed assigns it.
    ''' </summary>
    Public Sub New()
        Call Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' This and each Has* property below only report whether a component is present. None of them
    ''' returns the component's value.
    ''' </summary>
    Public ReadOnly Property HasUnderline() As Boolean
        Get
            ' HasStyleComponent reads only the flag in column 1. That flag becomes True on the
            ' first set of that component and never goes back to False.
            HasUnderline = HasStyleComponent(dmStyleComponentType.dmStyleComponentUnderline)
        End Get
    End Property

    Public ReadOnly Property HasItalic() As Boolean
        Get
            HasItalic = HasStyleComponent(dmStyleComponentType.dmStyleComponentItalic)
        End Get
    End Property

    Public ReadOnly Property HasBold() As Boolean
        Get
            HasBold = HasStyleComponent(dmStyleComponentType.dmStyleComponentBold)
        End Get
    End Property

    Public ReadOnly Property HasSuperscript() As Boolean
        Get
            HasSuperscript = HasStyleComponent(dmStyleComponentType.dmStyleComponentSuperscript)
        End Get
    End Property

    Public ReadOnly Property HasAlignHorizontal() As Boolean
        Get
            HasAlignHorizontal = HasStyleComponent(dmStyleComponentType.dmStyleComponentAlignHorizontal)
        End Get
    End Property

    Public ReadOnly Property HasAlignVertical() As Boolean
        Get
            HasAlignVertical = HasStyleComponent(dmStyleComponentType.dmStyleComponentAlignVertical)
        End Get
    End Property

    Public ReadOnly Property HasNumberType() As Boolean
        Get
            HasNumberType = HasStyleComponent(dmStyleComponentType.dmStyleComponentNumberType)
        End Get
    End Property

    Public ReadOnly Property HasNumberTypeChar() As Boolean
        Get
            HasNumberTypeChar = HasStyleComponent(dmStyleComponentType.dmStyleComponentNumberTypeChar)
        End Get
    End Property

    Public ReadOnly Property HasDecimalPlaces() As Boolean
        Get
            HasDecimalPlaces = HasStyleComponent(dmStyleComponentType.dmStyleComponentDecimalPlaces)
        End Get
    End Property

    Public ReadOnly Property HasIsNegative() As Boolean
        Get
            HasIsNegative = HasStyleComponent(dmStyleComponentType.dmStyleComponentIsNegative)
        End Get
    End Property

    Public ReadOnly Property HasIsNumeric() As Boolean
        Get
            HasIsNumeric = HasStyleComponent(dmStyleComponentType.dmStyleComponentIsNumeric)
        End Get
    End Property


    Private Sub Class_Initialize_Renamed()
        ' One row per component: whether the style sets it, and the value it sets.
        Dim styleVar(dmStyleComponentType.dmStyleComponentMax - 1, dmVarIndexType.dmVarIndexComponentValue) As Object
        ' Each row starts with the flag False and the value gcStyleUndefined. That is the state
        ' every getter sees for a component that has never been set.
        For component As Integer = 0 To dmStyleComponentType.dmStyleComponentMax - 1
            styleVar(component, dmVarIndexType.dmVarIndexHasComponent) = False
            styleVar(component, dmVarIndexType.dmVarIndexComponentValue) = gcStyleUndefined
        Next
        ' Arrays are reference types, so gStyleVar refers to this same array rather than a copy.
        gStyleVar = styleVar
    End Sub

    Private Function HasStyleComponent(ByVal vComponent As dmStyleComponentType) As Boolean
        Return CBool(gStyleVar(vComponent, dmVarIndexType.dmVarIndexHasComponent))
    End Function

    Private Function GetStyleComponent(ByVal vComponent As dmStyleComponentType) As Object
        ' For a component that has never been set, this returns the boxed integer -1337
        ' (gcStyleUndefined). Each typed getter then converts it unless it checks the flag first.
        Return gStyleVar(vComponent, dmVarIndexType.dmVarIndexComponentValue)
    End Function

    ''' <summary>
    ''' No member clears a component once set. Setting it again only overwrites column 2, and the
    ''' flag stays True.
    ''' </summary>
    Private Sub SetStyleComponent(ByVal vComponent As dmStyleComponentType, ByVal vValue As Object)
        gStyleVar(vComponent, dmVarIndexType.dmVarIndexHasComponent) = True
        gStyleVar(vComponent, dmVarIndexType.dmVarIndexComponentValue) = vValue
    End Sub

    Public Property NumberType As dmStyleNumberType
        Get
            ' Unset, this yields -1337 cast to dmStyleNumberType, which matches no named member.
            ' Callers should check HasNumberType first.
            Return CType(GetStyleComponent(dmStyleComponentType.dmStyleComponentNumberType), dmStyleNumberType)
        End Get
        Set(value As dmStyleNumberType)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentNumberType, value)
        End Set
    End Property

    ''' <summary>
    ''' The character that marks the number type in the text ("$", "%", "x" ...).
    ''' </summary>
    Public Property NumberTypeChar As String
        Get
            ' Unset, the stored -1337 converts through CStr to the string "-1337", not to an empty
            ' string.
            Return CStr(GetStyleComponent(dmStyleComponentType.dmStyleComponentNumberTypeChar))
        End Get
        Set(value As String)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentNumberTypeChar, value)
        End Set
    End Property

    Public Property IsNumeric_Renamed As Boolean
        Get
            ' AndAlso short-circuits, so an unset component returns False without converting the
            ' sentinel. CBool(-1337) would be True, because any non-zero number converts to True.
            Return HasIsNumeric AndAlso CBool(GetStyleComponent(dmStyleComponentType.dmStyleComponentIsNumeric))
        End Get
        Set(value As Boolean)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentIsNumeric, value)
        End Set
    End Property

    Public Property IsNegative As Boolean
        Get
            ' The same guard as IsNumeric_Renamed: unset gives False instead of CBool(-1337),
            ' which is True.
            Return HasIsNegative AndAlso CBool(GetStyleComponent(dmStyleComponentType.dmStyleComponentIsNegative))
        End Get
        Set(value As Boolean)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentIsNegative, value)
        End Set
    End Property

    Public Property DecimalPlaces As Integer
        Get
            ' Unset, this returns -1337, not 0. Check HasDecimalPlaces before using the result as
            ' a count.
            Return CInt(GetStyleComponent(dmStyleComponentType.dmStyleComponentDecimalPlaces))
        End Get
        Set(value As Integer)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentDecimalPlaces, value)
        End Set
    End Property

    Public Property Underline As dmStyleUnderlineType
        Get
            ' Unset, this yields -1337 cast to the enum, not dmUnderlineNone. The None-is-0
            ' default applies only to an unset variable, not to this property.
            Return CType(GetStyleComponent(dmStyleComponentType.dmStyleComponentUnderline), dmStyleUnderlineType)
        End Get
        Set(value As dmStyleUnderlineType)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentUnderline, value)
        End Set
    End Property

    Public Property Bold As Boolean
        Get
            ' The Has check keeps an unset Bold at False rather than CBool(-1337), which is True.
            Return HasBold AndAlso CBool(GetStyleComponent(dmStyleComponentType.dmStyleComponentBold))
        End Get
        Set(value As Boolean)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentBold, value)
        End Set
    End Property

    Public Property Italic As Boolean
        Get
            ' As with Bold, the guard makes an unset Italic read as False.
            Return HasItalic AndAlso CBool(GetStyleComponent(dmStyleComponentType.dmStyleComponentItalic))
        End Get
        Set(value As Boolean)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentItalic, value)
        End Set
    End Property

    Public Property AlignHorizontal As dmStyleAlignHorizontalType
        Get
            ' Unset, this returns -1337 as the enum rather than Left (0). Use HasAlignHorizontal
            ' to tell the two apart.
            Return CType(GetStyleComponent(dmStyleComponentType.dmStyleComponentAlignHorizontal), dmStyleAlignHorizontalType)
        End Get
        Set(value As dmStyleAlignHorizontalType)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentAlignHorizontal, value)
        End Set
    End Property

    Public Property AlignVertical As dmStyleAlignVerticalType
        Get
            ' Unset, this returns -1337 as the enum rather than Bottom (0). Use HasAlignVertical
            ' to tell the two apart.
            Return CType(GetStyleComponent(dmStyleComponentType.dmStyleComponentAlignVertical), dmStyleAlignVerticalType)
        End Get
        Set(value As dmStyleAlignVerticalType)
            SetStyleComponent(dmStyleComponentType.dmStyleComponentAlignVertical, value)
        End Set
    End Property

    ''' <summary>The style as one value (a row per component: whether it is set, and its value).</summary>
    Public Function GetVar() As Object
        ' Returns the internal array itself, not a copy, so a caller who writes into it changes
        ' this style's flags and values directly.
        Return gStyleVar
    End Function
End Class
