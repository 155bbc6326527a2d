// The report services and the browser requests are the program's internal classes; their tests reach them.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("QuickReportUI.Tests")]
