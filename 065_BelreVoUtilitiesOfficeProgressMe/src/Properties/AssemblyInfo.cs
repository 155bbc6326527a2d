using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("BelreVo.Utilities.OfficeProgressMeter.Tests")]
