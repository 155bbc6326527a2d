using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("BelreVo.Platform.ApplicationInterface.Tests")]
