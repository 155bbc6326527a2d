// The bridge's tests drive it through its engine adapter, as the internal constructor allows.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelreVo.BrowserUtilities.Services.Tests")]
