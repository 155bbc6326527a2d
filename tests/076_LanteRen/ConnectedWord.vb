Imports System.IO
Imports BelreVo.Interop.BelreVoUserInfo
Imports BelreVo.Interop.CoiAddin
Imports Extensibility
Imports LanteRen
Imports Word = Microsoft.Office.Interop.Word

''' <summary>
''' A test class's Word add-in, connected to the stand-in Word with one new document as Office
''' (OfficeHost) connects it (the director creates its COI component, registered in HookKeys.reg);
''' signed in. iGlobalBase is the add-in's own class the ActionIDs reach.
''' </summary>
Public MustInherit Class ConnectedWord
    Implements IDisposable

    Protected ReadOnly _addin As New OfficeAddinClass()
    Protected ReadOnly _word As New Word.Application()
    Protected ReadOnly _document As Word.Document
    Protected ReadOnly _global As New iGlobalBase()
    Protected _custom As Array = New Object() {}

    Protected Sub New()
        StandInSignIn.SignIn("jdoe", "123456")
        OfficeHost.Program.Register(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HookKeys.reg"))
        _document = _word.Documents.Add()
        _document.Content.Text = "Net sales by region:"
        _addin.OnConnection(_word, ext_ConnectMode.ext_cm_Startup, _addin, _custom)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, _custom)
        StandInSignIn.SignOut()
    End Sub

End Class
