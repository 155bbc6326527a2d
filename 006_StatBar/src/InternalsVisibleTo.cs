using System.Runtime.CompilerServices;

// The tests reach the status bar's message writer to the workstation (KratosCommunication).
[assembly: InternalsVisibleTo("StatBar.Tests")]
