' Holds the library's global state: the host PowerPoint application, loaded library objects, event
' suppression, the last pickup details and two lazily created wrappers. FdsHostApp wraps HostApp
' and Undo wraps FdsHostApp, so HostApp must be assigned before either is first read for them to
' be built.
Imports Microsoft.Office.Interop
Imports BelreVo.Utilities.Office
Imports EvtaTra.Utilities
Imports EvtaTra
Imports BelreVo.Utilities.Office.PowerPoint

Namespace DMPPTLib
Module mDom
    Public PPTLibProducts As Collection
    Public PPTLibLoaded As Boolean

    ''' <summary>
    ''' Both lazy wrappers below depend on this field; it is read but never assigned in this module.
    ''' </summary>
    Public HostApp As PowerPoint.Application

    Public oDMVBLib As diDMVBLib
    Public oDMDMSLib As DMLinkLib.diDMDMSLib

    Public oMenu As iMenu

    Public oPres As iPres
    Public oSlide As iSlide
    Public oPPTShape As iPPTShape
    Public IsDmsLibInitialized As Boolean

    Public SuspendEvents As Boolean
    Public LastPickupPresName As String
    Public LastPickupPath As String
    Public LastPickupShapeID As Integer
    Public LastPickupSlideID As Integer

    'for undo convenience--originated in SAFE code. This allows undo/redo even when switching between Office apps/Presentations.
    '(i.e. Ctrl+Z has some native capability to cross presentations but doesn't do the same across other Office apps)
    Private mFDSHostApp As PowerPoint.PowerPointApplication
    Public ReadOnly Property FdsHostApp As PowerPoint.PowerPointApplication
        Get
            ' Only a successful construction is cached. With no HostApp, or a failed constructor,
            ' the field stays Nothing and the next read tries again.
            If mFDSHostApp Is Nothing Then
                Try
                    If HostApp Is Nothing Then
                        Logger.LogError("Tried to create FDS PowerPointApplication with no HostApp")
                        Return Nothing
                    End If

                    ' Once created, the wrapper is kept even if HostApp is later replaced, because
                    ' nothing in this module resets the cache.
                    mFDSHostApp = New PowerPoint.PowerPointApplication(HostApp)
                Catch ex As Exception
                    Logger.LogError("Failed to create Atlas PowerPointApplication", ex)
                End Try
            End If

            Return mFDSHostApp
        End Get
    End Property
    Private mHostAppUndo As PowerPoint.Undo
    Public ReadOnly Property Undo As PowerPoint.Undo
        Get
            ' Built from FdsHostApp, so it reuses that single wrapper. A failure is logged and the
            ' creation is retried on the next read.
            If mHostAppUndo Is Nothing Then
                Try
                    mHostAppUndo = New PowerPoint.Undo(FdsHostApp)
                Catch ex As Exception
                    Logger.LogError("Failed to create Atlas PowerPoint.Undo", ex)
                End Try
            End If


            Return mHostAppUndo
        End Get
    End Property

End Module
End Namespace
