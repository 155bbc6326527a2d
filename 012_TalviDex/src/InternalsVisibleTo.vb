<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("DMFastTrack_NET.Tests")>
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("RensaLor.Tests")>
