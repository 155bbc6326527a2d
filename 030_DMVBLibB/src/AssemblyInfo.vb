Imports System.Reflection

' The templates installed with the library carry its file version (DefaultTemplateManager), so a
' new version of the library installs them anew.
<Assembly: AssemblyTitle("DMVBLibB")>
<Assembly: AssemblyVersion("1.0.0.0")>
<Assembly: AssemblyFileVersion("1.0.0.0")>
