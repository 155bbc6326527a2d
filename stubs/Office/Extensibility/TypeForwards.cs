// Office's Extensibility types (the interface by which Office connects a COM add-in, and its connect
// and disconnect modes) come from the served package Microsoft.VisualStudio.Interop; a part built
// against this assembly finds them there.
using System.Runtime.CompilerServices;

[assembly: TypeForwardedTo(typeof(Extensibility.IDTExtensibility2))]
[assembly: TypeForwardedTo(typeof(Extensibility.ext_ConnectMode))]
[assembly: TypeForwardedTo(typeof(Extensibility.ext_DisconnectMode))]
