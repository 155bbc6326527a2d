' Adds WPF members to the My namespace whenever _MyType is not Empty. My.Application casts the
' running WPF application. My.Computer, My.User, My.Log and My.Windows come from per-thread
' providers. Each window property under My.Windows creates its form on the first read and caches
' it in a public field. It returns that same object until the property is set to Nothing. A
' thread-static table of window types under construction stops a window constructor from reading
' its own My.Windows property.
#If _MyType <> "Empty" Then

Namespace My
    ''' <summary>
    ''' Module used to define the properties that are available in the My Namespace for WPF projects.
    ''' </summary>
    ''' <remarks></remarks>
    <Global.Microsoft.VisualBasic.HideModuleName()> _
    Module MyWpfExtension
        ''' <summary>
        ''' ThreadSafeObjectProvider hands out one instance per thread and creates it on that
        ''' thread's first GetInstance call.
        ''' </summary>
        Private s_User As New ThreadSafeObjectProvider(Of Global.TalviDex.FootnoteSuperscriptCellInfo)
        Private s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private s_Windows As New ThreadSafeObjectProvider(Of MyWindows)
        Private s_Log As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Logging.Log)

        ''' <summary>
        ''' Returns information about the current application.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Application() As Global.TalviDex.Application
            Get
                ' CType gives Nothing when Current is Nothing, and raises InvalidCastException
                ' when the running application is of another type.
                Return CType(Global.System.Windows.Application.Current, Global.TalviDex.Application)
            End Get
        End Property

        ''' <summary>
        ''' Returns information about the host computer.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                ' The instance is created on first access for the calling thread.
                Return s_Computer.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns information for the current Web user.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property User() As Global.TalviDex.FootnoteSuperscriptCellInfo
            Get
                ' Comes from s_User, so each thread sees its own FootnoteSuperscriptCellInfo, with
                ' fields at their defaults until something sets them.
                Return s_User.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Returns the Application Log object.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend ReadOnly Property Log() As Global.Microsoft.VisualBasic.Logging.Log
            Get
                ' Per-thread Log instance from s_Log.
                Return s_Log.GetInstance()
            End Get
        End Property

        ''' <summary>
        ''' Each thread gets its own MyWindows from s_Windows, so the window instances cached in it
        ''' are per thread as well. DebuggerHidden keeps the debugger from stepping into this
        ''' getter.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.Diagnostics.DebuggerHidden()> _
        Friend ReadOnly Property Windows() As MyWindows
            Get
                Return s_Windows.GetInstance()
            End Get
        End Property


        ''' <summary>
        ''' Provides access to WPF Windows added to this project.
        ''' </summary>
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
        <Global.System.Runtime.CompilerServices.CompilerGenerated()> _
        Friend NotInheritable Class MyWindows

            ''' <summary>
            ''' ThreadStatic gives each thread its own table, starting as Nothing. A type is present
            ''' only while its constructor is running.
            ''' </summary>
            <ThreadStatic()> Private Shared s_WindowBeingCreated As Global.System.Collections.Hashtable

            ''' <summary>
            ''' Returns the cached instance when there is one. Otherwise it constructs a new T and
            ''' returns it without storing it; the calling property stores the result.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Shared Function Create__Instance__(Of T As {New, Global.System.Windows.Window})(ByVal instance As T) As T
                If instance Is Nothing Then
                    ' A key here means T's constructor is already running on this thread and has
                    ' come back through the same property. Throwing stops endless recursion.
                    If s_WindowBeingCreated IsNot Nothing AndAlso s_WindowBeingCreated.ContainsKey(GetType(T)) Then
                        Throw New InvalidOperationException("The window cannot be accessed via My.Windows from the Window constructor.")
                    End If
                    ' Built on first use on each thread, because the ThreadStatic field starts as
                    ' Nothing on every thread.
                    If s_WindowBeingCreated Is Nothing Then
                        s_WindowBeingCreated = New Global.System.Collections.Hashtable()
                    End If
                    ' Hashtable.Add would throw on a duplicate key, which the check above rules
                    ' out.
                    s_WindowBeingCreated.Add(GetType(T), Nothing)
                    Try
                        Return New T()
                    Finally
                        ' Removing the key in Finally clears the mark even when the constructor
                        ' throws, so a later read can try again.
                        s_WindowBeingCreated.Remove(GetType(T))
                    End Try
                Else
                    Return instance
                End If
            End Function

            <Global.System.Diagnostics.DebuggerHidden()> _
            Private Sub Dispose__Instance__(Of T As Global.System.Windows.Window)(ByRef instance As T)
                instance = Nothing
            End Sub

            ''' <summary>
            ''' ThreadSafeObjectProvider needs a public parameterless constructor to create
            ''' MyWindows.
            ''' </summary>
            <Global.System.Diagnostics.DebuggerHidden()> _
            <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Sub New()
                MyBase.New()
            End Sub

            ''' <summary>
            ''' Equals, GetHashCode and ToString only forward to Object. EditorBrowsable Never hides
            ''' them from IntelliSense.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function Equals(ByVal o As Object) As Boolean
                Return MyBase.Equals(o)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function GetHashCode() As Integer
                Return MyBase.GetHashCode
            End Function
            ''' <summary>
            ''' Returns GetType(MyWindows) directly instead of calling Object.GetType.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Friend Overloads Function [GetType]() As Global.System.Type
                Return GetType(MyWindows)
            End Function
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> _
            Public Overrides Function ToString() As String
                Return MyBase.ToString
            End Function

            ''' <summary>
            ''' Get creates the form on the first read and stores it, so later reads return the same
            ''' instance. Set accepts the cached instance (no change) or Nothing (drops the
            ''' reference). Any other value raises ArgumentException.
            ''' </summary>
            Public Property fApplyStyleToTable() As Global.TalviDex.VbaForms.fApplyStyleToTable
                Get
                    Me.m_fApplyStyleToTable = Create__Instance__(Of Global.TalviDex.VbaForms.fApplyStyleToTable)(Me.m_fApplyStyleToTable)
                    Return Me.m_fApplyStyleToTable
                End Get
                Set(value As Global.TalviDex.VbaForms.fApplyStyleToTable)
                    ' Assigning the instance already cached, or Nothing while nothing is cached,
                    ' returns here without any change.
                    If value Is Me.m_fApplyStyleToTable Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fApplyStyleToTable)(Me.m_fApplyStyleToTable)
                        Return
                    End If
                    ' Only Nothing can reset the cache, so a caller cannot swap in a different
                    ' form object.
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' The backing field is public but hidden from IntelliSense. Writing it directly skips
            ''' the Nothing-only rule of the setter.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fApplyStyleToTable As Global.TalviDex.VbaForms.fApplyStyleToTable


            ''' <summary>
            ''' Follows the same create-on-read, clear-with-Nothing rule as fApplyStyleToTable, with
            ''' fExportSheet as the form type.
            ''' </summary>
            Public Property fExportSheet() As Global.TalviDex.fExportSheet
                Get
                    Me.m_fExportSheet = Create__Instance__(Of Global.TalviDex.fExportSheet)(Me.m_fExportSheet)
                    Return Me.m_fExportSheet
                End Get
                Set(value As Global.TalviDex.fExportSheet)
                    ' Setting the cached instance or Nothing when nothing is cached is a no-op.
                    If value Is Me.m_fExportSheet Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.fExportSheet)(Me.m_fExportSheet)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            ''' <summary>
            ''' A direct write here replaces the cached form without the setter's checks.
            ''' </summary>
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fExportSheet As Global.TalviDex.fExportSheet


#If False Then ' fLabeledTable is left out of the build (README)
            ''' <summary>
            ''' Same pattern again. Reading it after setting Nothing yields a new fLabeledTable
            ''' rather than the old one.
            ''' </summary>
            Public Property fLabeledTable() As Global.TalviDex.VbaForms.fLabeledTable
                Get
                    Me.m_fLabeledTable = Create__Instance__(Of Global.TalviDex.VbaForms.fLabeledTable)(Me.m_fLabeledTable)
                    Return Me.m_fLabeledTable
                End Get
                Set(value As Global.TalviDex.VbaForms.fLabeledTable)
                    If value Is Me.m_fLabeledTable Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fLabeledTable)(Me.m_fLabeledTable)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fLabeledTable As Global.TalviDex.VbaForms.fLabeledTable
#End If


#If False Then ' fPasteRowColInfo is left out of the build (README)
            ''' <summary>
            ''' The same lazy pattern for fPasteRowColInfo. Reading it from inside its own
            ''' constructor throws InvalidOperationException.
            ''' </summary>
            Public Property fPasteRowColInfo() As Global.TalviDex.VbaForms.fPasteRowColInfo
                Get
                    Me.m_fPasteRowColInfo = Create__Instance__(Of Global.TalviDex.VbaForms.fPasteRowColInfo)(Me.m_fPasteRowColInfo)
                    Return Me.m_fPasteRowColInfo
                End Get
                Set(value As Global.TalviDex.VbaForms.fPasteRowColInfo)
                    If value Is Me.m_fPasteRowColInfo Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fPasteRowColInfo)(Me.m_fPasteRowColInfo)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fPasteRowColInfo As Global.TalviDex.VbaForms.fPasteRowColInfo
#End If


            ''' <summary>
            ''' Caches one fSmartDependents per MyWindows instance. Setting Nothing only drops the
            ''' reference.
            ''' </summary>
            Public Property fSmartDependents() As Global.TalviDex.VbaForms.fSmartDependents
                Get
                    Me.m_fSmartDependents = Create__Instance__(Of Global.TalviDex.VbaForms.fSmartDependents)(Me.m_fSmartDependents)
                    Return Me.m_fSmartDependents
                End Get
                Set(value As Global.TalviDex.VbaForms.fSmartDependents)
                    If value Is Me.m_fSmartDependents Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fSmartDependents)(Me.m_fSmartDependents)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartDependents As Global.TalviDex.VbaForms.fSmartDependents


#If False Then ' fSmartFillDates is left out of the build (README)
            ''' <summary>
            ''' The same lazy pattern for fSmartFillDates. Any non-Nothing value other than the
            ''' cached form raises ArgumentException.
            ''' </summary>
            Public Property fSmartFillDates() As Global.TalviDex.VbaForms.fSmartFillDates
                Get
                    Me.m_fSmartFillDates = Create__Instance__(Of Global.TalviDex.VbaForms.fSmartFillDates)(Me.m_fSmartFillDates)
                    Return Me.m_fSmartFillDates
                End Get
                Set(value As Global.TalviDex.VbaForms.fSmartFillDates)
                    If value Is Me.m_fSmartFillDates Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fSmartFillDates)(Me.m_fSmartFillDates)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartFillDates As Global.TalviDex.VbaForms.fSmartFillDates
#End If


#If False Then ' fSmartFillNumbers is left out of the build (README)
            ''' <summary>
            ''' The same lazy pattern for fSmartFillNumbers, cached in m_fSmartFillNumbers.
            ''' </summary>
            Public Property fSmartFillNumbers() As Global.TalviDex.VbaForms.fSmartFillNumbers
                Get
                    Me.m_fSmartFillNumbers = Create__Instance__(Of Global.TalviDex.VbaForms.fSmartFillNumbers)(Me.m_fSmartFillNumbers)
                    Return Me.m_fSmartFillNumbers
                End Get
                Set(value As Global.TalviDex.VbaForms.fSmartFillNumbers)
                    If value Is Me.m_fSmartFillNumbers Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fSmartFillNumbers)(Me.m_fSmartFillNumbers)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartFillNumbers As Global.TalviDex.VbaForms.fSmartFillNumbers
#End If


            ''' <summary>
            ''' Caches one fSmartFormulaColumnSpacing. After Nothing is assigned, the next read
            ''' constructs a new form.
            ''' </summary>
            Public Property fSmartFormulaColumnSpacing() As Global.TalviDex.fSmartFormulaColumnSpacing
                Get
                    Me.m_fSmartFormulaColumnSpacing = Create__Instance__(Of Global.TalviDex.fSmartFormulaColumnSpacing)(Me.m_fSmartFormulaColumnSpacing)
                    Return Me.m_fSmartFormulaColumnSpacing
                End Get
                Set(value As Global.TalviDex.fSmartFormulaColumnSpacing)
                    If value Is Me.m_fSmartFormulaColumnSpacing Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.fSmartFormulaColumnSpacing)(Me.m_fSmartFormulaColumnSpacing)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartFormulaColumnSpacing As Global.TalviDex.fSmartFormulaColumnSpacing


            ''' <summary>
            ''' Caches one fSmartFormulaRowSpacing, created on first read through
            ''' Create__Instance__.
            ''' </summary>
            Public Property fSmartFormulaRowSpacing() As Global.TalviDex.fSmartFormulaRowSpacing
                Get
                    Me.m_fSmartFormulaRowSpacing = Create__Instance__(Of Global.TalviDex.fSmartFormulaRowSpacing)(Me.m_fSmartFormulaRowSpacing)
                    Return Me.m_fSmartFormulaRowSpacing
                End Get
                Set(value As Global.TalviDex.fSmartFormulaRowSpacing)
                    If value Is Me.m_fSmartFormulaRowSpacing Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.fSmartFormulaRowSpacing)(Me.m_fSmartFormulaRowSpacing)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartFormulaRowSpacing As Global.TalviDex.fSmartFormulaRowSpacing


            ''' <summary>
            ''' Caches one fSmartPrecedents. Its constructor must not read this property, or it
            ''' throws InvalidOperationException.
            ''' </summary>
            Public Property fSmartPrecedents() As Global.TalviDex.VbaForms.fSmartPrecedents
                Get
                    Me.m_fSmartPrecedents = Create__Instance__(Of Global.TalviDex.VbaForms.fSmartPrecedents)(Me.m_fSmartPrecedents)
                    Return Me.m_fSmartPrecedents
                End Get
                Set(value As Global.TalviDex.VbaForms.fSmartPrecedents)
                    If value Is Me.m_fSmartPrecedents Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.VbaForms.fSmartPrecedents)(Me.m_fSmartPrecedents)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fSmartPrecedents As Global.TalviDex.VbaForms.fSmartPrecedents


#If False Then ' fWarningBloatedXlb is left out of the build (README)
            ''' <summary>
            ''' The same lazy pattern for fWarningBloatedXlb, cached in m_fWarningBloatedXlb.
            ''' </summary>
            Public Property fWarningBloatedXlb() As Global.TalviDex.fWarningBloatedXlb
                Get
                    Me.m_fWarningBloatedXlb = Create__Instance__(Of Global.TalviDex.fWarningBloatedXlb)(Me.m_fWarningBloatedXlb)
                    Return Me.m_fWarningBloatedXlb
                End Get
                Set(value As Global.TalviDex.fWarningBloatedXlb)
                    If value Is Me.m_fWarningBloatedXlb Then Return
                    If value Is Nothing Then
                        Me.Dispose__Instance__(Of Global.TalviDex.fWarningBloatedXlb)(Me.m_fWarningBloatedXlb)
                        Return
                    End If
                    Throw New ArgumentException("Property can only be set to Nothing")
                End Set
            End Property
            <Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Never)> Public m_fWarningBloatedXlb As Global.TalviDex.fWarningBloatedXlb
#End If
        End Class
    End Module
End Namespace

#End If
