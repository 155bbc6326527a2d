// The report options and their periods are the library's internal classes; their tests reach them.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelreVo.QRLib.Tests")]
