using System.Reflection;
using System.Runtime.CompilerServices;
using System.Resources;

[assembly: AssemblyVersion("2016.75.2.0")]
[assembly: AssemblyFileVersion("2016.75.2.0")]
