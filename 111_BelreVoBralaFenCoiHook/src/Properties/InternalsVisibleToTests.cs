using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("BelreVo.BralaFen.CoiHook.Tests")]
