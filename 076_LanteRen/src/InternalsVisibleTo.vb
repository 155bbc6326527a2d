<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("LanteRen_NET.Tests")>
