using System.Runtime.CompilerServices;

// The application's COI component (072) starts the application through its internal services
// (service provider populator, command center).
[assembly: InternalsVisibleTo("BelreVo.Platform.Application.ICS.Coi")]
