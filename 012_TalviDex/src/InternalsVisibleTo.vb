<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DMFastTrack_NET.Tests")>
