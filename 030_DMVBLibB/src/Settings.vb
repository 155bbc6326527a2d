''' <summary>
''' Typed application settings reached through one shared instance. defaultInstance is created once,
''' when the class is first used, and is wrapped by SettingsBase.Synchronized so calls from several
''' threads are serialized. Every read of Default returns that same wrapped object.
''' </summary>
<Global.System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")>
<Global.System.ComponentModel.EditorBrowsable(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class Settings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As Settings = CType(Global.System.Configuration.SettingsBase.Synchronized(New Settings()), Settings)

    Public Shared ReadOnly Property [Default] As Settings
        Get
            Return defaultInstance
        End Get
    End Property

End Class
