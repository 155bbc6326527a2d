Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports DMVBLibB.iDirector
Imports DMDMSLib
Imports DMVBLibB
Imports DMLinkLib
Imports DMUtilities
Imports DMUtilities.StringUtilities
Imports BelreVo.Interop.OfficeProgressMeter
Imports EvtaTra.Utilities

Imports System.Runtime.InteropServices

''' <summary>
''' Exposed to COM with a dual class interface, so public members are reachable both by late
''' binding and through the vtable; reordering or removing public members changes that interface
''' for COM callers.
''' </summary>
<ComVisible(True), Guid("e42645ff-6823-4716-afb2-5d1315538fd4"), ClassInterface(ClassInterfaceType.AutoDual), ProgId("CalnoNor.iGlobalDontUseMe")>
Partial Public Class iGlobalBase

    Private gAbortLinkTransfer As Boolean


#Region " Shared Functions - used by both iPublic and iGlobal"

    '- licensing check that can be overridden by derived classes if they want, so this can stay in iGlobal even though it appears in iPublic
    Public Overridable Function LicenseCheck() As Boolean
        ' The base class always passes the check; a derived class can override it to restrict
        ' use.
        Return True
    End Function

    <DebuggerStepThrough>
    Private Function TryGetItemByIndex(array As Object, index As Integer) As Object
        Try
            ' Late-bound index on any object: an out-of-range index, an object with no default
            ' member or any other failure gives Nothing instead of raising.
            Return array(index)
        Catch
            Return Nothing
        End Try
    End Function

#End Region

End Class

<ComVisible(True), Guid("7498cf6a-a5b2-4c99-aac5-54e26f008313"), ClassInterface(ClassInterfaceType.AutoDual), ProgId("CalnoNor.iPublic")>
Partial Public Class iPublic
    Implements ICoiComponent

#Region " Member Variables "

    'reference to global (private so it can return public implementation)
    Private gGlobal As iGlobal
    Private gStartedByCoi As Boolean

#End Region

#Region " Member Functions "

#Region "COI Functions"


    '************************************************************************************
    'CallByActionID
    'Inputs:     vActionID - the ID to evaluate (CALL THE APPROPRIATE FUNCTION WITH THE
    '                                            MATCHING NAME!!!)
    '            vTag - optional argument passed to the called function
    '            rRetVal - return value
    'Purpose:    handles a COI command
    '************************************************************************************
    Private Function CallByActionID(ByVal vActionID As String, ByVal vTag As String, ByRef rRetVal As Object) As Integer Implements ICoiComponent.CallByActionID
        ' Any error from the dispatched call, including an action name with no matching
        ' method, is returned as its error number rather than raised to the director.
        On Error GoTo ErrHandler
        ' An empty tag means the named method is called with no argument; Nothing also
        ' compares equal to "" here.
        If vTag = "" Then
            rRetVal = CallByName(gGlobal, vActionID, CallType.Method)
        Else
            rRetVal = CallByName(gGlobal, vActionID, CallType.Method, vTag)
        End If
        ' Zero tells the director the action succeeded.
        CallByActionID = 0
    Finally_:
        Exit Function

ErrHandler:
        CallByActionID = Err.Number
        GoTo Finally_
    End Function

#End Region

#Region " Private "

    Private Function Create(ByVal vApp As Microsoft.Office.Interop.Word.Application, _
                            Optional ByVal vSilent As Boolean = False) As Boolean

        'increment the reference count and stuff
        Dim ReturningExistingObject As Boolean

        On Error GoTo ErrHandler
        NewPublic(ReturningExistingObject, vApp, vSilent)
        ' Creation stops here with False unless NewPublic sets ReturningExistingObject.
        If Not ReturningExistingObject Then Return False

        'create the global object
        gGlobal = NewGlobal()
        If gGlobal Is Nothing Then Return False

        Return True

' An error in either step makes Create report False instead of raising.
ErrHandler:
        Return False
    End Function

#End Region

#End Region

End Class
