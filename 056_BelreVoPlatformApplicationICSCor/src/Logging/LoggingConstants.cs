/*
 * Shared key strings for log entries, held as static readonly fields. Callers read them at run
 * time rather than copying the values into their own assemblies, as they would with const.
 */
namespace BelreVo.Platform.Application.ICS.Core.Logging
{
	public static class LoggingConstants
	{
		public static readonly string SyvarelStartupLoggingKey = "SyvarelStartup";

		// Logging keys
		public static readonly string ThirdPipe = nameof(ThirdPipe);
		public static readonly string ChainIdKey = "x-datadirect-request-key";
		public static readonly string ResolveBenchmark = nameof(ResolveBenchmark);
		public static readonly string TickHistory = nameof(TickHistory);
		public static readonly string SnapshotService = nameof(SnapshotService);
		public static readonly string FqlFetch = nameof(FqlFetch);
		public static readonly string IcsServiceProtocolExecute = "RunApp";
		public static readonly string EaServiceProtocolExecute = "EaService";
   }
}
