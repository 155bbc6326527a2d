<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DMPresLinkPPT_NET.Tests")>
