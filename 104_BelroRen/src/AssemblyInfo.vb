Imports System.Reflection
Imports System.Runtime.InteropServices

' General Information about an assembly is controlled through the following 
' set of attributes. Change these attribute values to modify the information
' associated with an assembly.

<Assembly: AssemblyTitle("BelroRen Office and Interop")>
<Assembly: AssemblyDescription("Excel Interop for DM Link Client. Provides the BelroRen_NET.dll.")>

<Assembly: Guid("5E0F2EA5-F308-4CDD-91D9-A9B1B8752DD7")> 
