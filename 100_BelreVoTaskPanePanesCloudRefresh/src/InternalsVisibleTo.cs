using System.Runtime.CompilerServices;

// The tests reach the pane's internal services and results.
[assembly: InternalsVisibleTo("BelreVo.TaskPane.Panes.CloudRefresh.Tests")]
