' Creates one product's public object from its DLL name, builds the VB and Excel library wrappers
' it depends on, and hands both libraries to the product to get its global object.
' InstantiateProduct is the only path that fills the three object fields. The iPublic and iGlobal
' properties expose them, and OnDispose releases them. DemandLoadedProduct puts that work off
' until one of the properties is first read, and attempts it at most once.
Option Explicit On
Imports DMVBLibB
Imports EvtaTra
Imports EvtaTra.Utilities

'--------------------------------------------------------------------------------------------
Friend Class diDMApplication : Inherits DisposableBase
    '--------------------------------------------------------------------------------------------
    Private gDMVBLib As diDMVBLib
    Private gDMXLLib As diDMXLLib
    ''' <summary>
    ''' Held as Object and called late-bound (dmProductVersion, NewPublic, NewGlobal), because the
    ''' concrete iPublic type differs for each DLL name.
    ''' </summary>
    Private gPublic As Object
    Private gGlobal As Object
    '--------------------------------------------------------------------------------------------
    Protected Function InstantiateProduct(vProductInfo As ProductInfo, ByRef rSilent As Boolean) As Boolean
        '***Will set rSilent to False if fails and not silent.
        Dim sw As New Stopwatch()
        ' Timed so the final log line reports the instantiation time in seconds to two decimals:
        ' 1.237 s elapsed is logged as 1.24 sec.
        sw.Start()
        Try
            Dim vProductCodeName As String = vProductInfo.CodeName
            Logger.LogInfo("Instantiating " & vProductInfo.CodeName)
            ' An unrecognised DLL name yields Nothing here and ends the attempt with False.
            gPublic = GetPublicFromName(vProductInfo.DllName)
            If gPublic Is Nothing Then
                Logger.LogError("Failed to get public from DLL: " & vProductInfo.DllName)
                Return False
            End If
            Dim msg As String = "for the product " & vProductInfo.FullName & ".  The application will not be loaded."
            gDMVBLib = New diDMVBLib
            ' The VB library must exist before NewPublic, which receives its iPublic; version and
            ' build are read from the product object just created.
            If Not gDMVBLib.Create(vProductInfo, gPublic.dmProductVersion, gPublic.dmProductBuild, rSilent) Then
                If Not rSilent Then
                    Logger.LogError("Unable to load VBLib " & msg)
                End If
                Return False
            End If
            gDMXLLib = New diDMXLLib
            ' Fails when the host's shared Excel library has not been set up, as diDMXLLib.Create
            ' checks.
            If Not gDMXLLib.Create(vProductInfo.CodeName, vProductInfo.Name) Then
                Logger.LogError("Unable to load DMXLLibB " & msg)
                Return False
            End If

            Dim success As Boolean
            ' success is filled in by the late-bound call; the product receives the host
            ' application and both library objects.
            gPublic.NewPublic(success, mDOM.HostApp, gDMVBLib.iPublic, gDMXLLib.iPublic)
            If Not success Then
                Return False
            End If
            gGlobal = gPublic.NewGlobal
            If gGlobal Is Nothing Then Return False

            ' If the product object is not a ProductBase, the cast throws and the Catch below
            ' turns that into a False result.
            DirectCast(gPublic, ProductBase).OnInstantiate()

            Logger.LogInfo($"Product {vProductCodeName} instantiated: {sw.Elapsed.TotalSeconds:F2} sec")

            Return True
        Catch ex As Exception
            ' Any exception from the steps above is logged with the product code name and reported
            ' as failure instead of being propagated.
            Logger.LogError(String.Format("Error creating product {0}", vProductInfo.CodeName), ex)
            Return False
        End Try
    End Function
    '--------------------------------------------------------------------------------------------
    Private Shared Function GetPublicFromName(ByVal dllName As String) As Object
        ' Matches the DLL name exactly and case-sensitively, and each call creates a new object.
        Select Case dllName
            Case "DMModelingToolPack"
                Return New DMModelingToolPack.iPublic
            Case "DMFastTrack"
                Return New TalviDex.iPublic
            Case "TalnoNia"
                Return New TalnoNia.iPublic
            Case "BelroRen"
                Return New BelroRen.iPublic
            Case Else
                Logger.LogError("Unrecognized dllName parameter: " & dllName)
                Return Nothing
        End Select
    End Function
    '--------------------------------------------------------------------------------------------
    Protected Overrides Sub OnDispose()
        ' The product goes first, then its libraries, the reverse of InstantiateProduct's order.
        If TypeOf gPublic Is IDisposable Then DirectCast(gPublic, IDisposable).Dispose()
        If gDMXLLib IsNot Nothing Then gDMXLLib.Dispose()
        If gDMVBLib IsNot Nothing Then gDMVBLib.Dispose()
    End Sub
    '--------------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property iPublic() As Object
        Get
            Return gPublic
        End Get
    End Property
    '--------------------------------------------------------------------------------------------
    Public Overridable ReadOnly Property iGlobal() As Object
        Get
            Return gGlobal
        End Get
    End Property
End Class
'--------------------------------------------------------------------------------------------
Friend Class DemandLoadedProduct : Inherits diDMApplication
    Private _haveFailedToInstantiate As Boolean
    Private _isInstantiated As Boolean
    Private _shouldUseSilentMode As Boolean
    Private _productInfo As ProductInfo
    ''' <summary>
    ''' Only stores the arguments; nothing is loaded until iPublic or iGlobal is first read.
    ''' </summary>
    Public Sub New(vProductInfo As ProductInfo, vSilent As Boolean)
        _productInfo = vProductInfo
        _shouldUseSilentMode = vSilent
    End Sub
    Public Overrides ReadOnly Property iGlobal() As Object
        Get
            EnsureInstantiated()
            Return MyBase.iGlobal
        End Get
    End Property
    Public Overrides ReadOnly Property iPublic() As Object
        Get
            EnsureInstantiated()
            Return MyBase.iPublic
        End Get
    End Property

    Protected Overrides Sub OnDispose()
        If Not _isInstantiated Then Return
        MyBase.OnDispose()
    End Sub

    ''' <summary>
    ''' Runs InstantiateProduct until it has either succeeded or failed once. After a failure the
    ''' flag blocks further attempts, so every later property read returns the base field as it
    ''' stands, without retrying.
    ''' </summary>
    Private Sub EnsureInstantiated()
        If _isInstantiated Then Return
        If _haveFailedToInstantiate Then Return
        If InstantiateProduct(_productInfo, _shouldUseSilentMode) Then
            _isInstantiated = True
            Return
        End If
        _haveFailedToInstantiate = True
    End Sub
End Class
'--------------------------------------------------------------------------------------------
