Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows




' Information about this assembly is defined by the following attributes. 
' Change them to the values specific to your project.

#If VBA7 Then
<Assembly: Guid("D6FAAA77-D444-4628-9192-04ABDDAE29CC")> 
#Else
<Assembly: Guid("13775475-913D-4375-917B-0B8DD79DE91F")>
#End If

<Assembly: AssemblyTitle("Modeling Tools")> 
<Assembly: AssemblyDescription("")> 
<Assembly: AssemblyConfiguration("")> 
<Assembly: AssemblyCompany("Example Holdings")> 
<Assembly: AssemblyProduct("DMModelingToolPack_NET")> 
<Assembly: AssemblyCopyright("Copyright © Example Holdings 2011-2022")> 
<Assembly: AssemblyTrademark("")> 
<Assembly: AssemblyCulture("")> 

' This attribute ties your WPF code in the Office assemblies to
' your WPF user controls & windows. It enables the use of their
' WPF resources.
' {0} - themes/generic.xaml
' {1} - URI to the XAML with your WPF resources.
<Assembly: ThemeInfo(
    ResourceDictionaryLocation.SourceAssembly, _
    ResourceDictionaryLocation.SourceAssembly)> 

' Version information for an assembly consists of the following four values:
'
'      Major Version
'      Minor Version 
'      Build Number
'      Revision
'
' You can specify all the values or you can default the Build and Revision Numbers 
' by using the '*' as shown below:
' <Assembly: AssemblyVersion("1.0.*")> 

<Assembly: AssemblyVersion("2016.75.2.0")> 
<Assembly: AssemblyFileVersion("2016.75.2")>
