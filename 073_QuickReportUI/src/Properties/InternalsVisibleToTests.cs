// The report services and the browser requests are the program's internal classes; their tests reach them.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("QuickReportUI.Tests")]
// The quick-report library (093) builds on the classes it shares with this part, which build here.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("BelreVo.QRLib")]
