using System.Runtime.CompilerServices;

// The model's tests reach its internal pieces (transformations, the identifiers' plumbing).
[assembly: InternalsVisibleTo("BelreVo.Platform.Application.ICS.Model.Tests")]
