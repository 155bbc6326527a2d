using System.Runtime.CompilerServices;

// The component's tests reach its reference manager service.
[assembly: InternalsVisibleTo("BelreVo.Platform.Application.ICS.Coi.Tests")]
