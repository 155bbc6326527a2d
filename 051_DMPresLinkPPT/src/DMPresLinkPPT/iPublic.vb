' Exposes a COM component that sets up a shared iGlobal object for a PowerPoint application and
' then runs actions on it by method name. Create assigns gGlobal, and CallByActionID dispatches
' through that object, so it relies on Create having set it.
Option Strict Off
Option Explicit On

Imports BelreVo.Interop.CoiDirector
Imports Microsoft.Office.Interop.PowerPoint
Imports System.Runtime.InteropServices

Namespace DMPresLinkPPT
<
ComVisible(True),
ProgIdAttribute("DMPresLinkPPT_NET.iPublic"),
ClassInterface(ClassInterfaceType.AutoDual),
Guid("95537ac9-86d0-4b48-8c4d-5439797fa256")>
Partial Public Class iPublic
    Implements ICoiComponent
    
    Private gStartedByCoi As Boolean
    Private gGlobal As iGlobal
    
    Sub New()
        MyBase.New
    End Sub
    
    Private Function CallByActionID(ByVal vActionID As String, ByVal vTag As String, ByRef rRetVal As Object) As Integer
        
        On Error GoTo ErrorHandler
        
        ' An empty tag calls the named method with no arguments; any other tag is passed as its
        ' single argument.
        If vTag = "" Then
            rRetVal = CallByName(gGlobal, vActionID, CallType.Method)
        Else
            rRetVal = CallByName(gGlobal, vActionID, CallType.Method, vTag)
        End If
        
    ' Success also falls through here, so the result is 0 on success and the error number
    ' otherwise; on failure rRetVal keeps its previous value.
    ErrorHandler: 
        CallByActionID = Err.Number
    End Function
    
    Private Function Create(ByVal vApp As Microsoft.Office.Interop.PowerPoint.Application, Optional ByVal vSilent As Boolean = False, Optional ByRef rSilent As Boolean = False) As Boolean
        
        Dim RetVal As Boolean
        Dim myCreate As Boolean
        
        On Error GoTo ErrorHandler
        
        Call NewPublic(myCreate, vApp, vSilent)
        ' When NewPublic reports no creation, rSilent is set and Create returns False without
        ' building gGlobal.
        If myCreate = False Then
            rSilent = True
            Exit Function
        End If
        
        gGlobal = NewGlobal
        If Not gGlobal Is Nothing Then
            RetVal = True
        End If
        
    ' Any error jumps here with RetVal still False, so failures return False.
    ErrorHandler: 
        Create = RetVal
    End Function
    
End Class
End Namespace
