[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelreVo.Platform.Presentation.Tests")]
