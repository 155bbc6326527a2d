using System;

namespace BelreVo.Utilities.Atlas
{
	/// <summary>
	/// Frees what is no longer referenced, Office's COM objects included: their finalizers
	/// release them.
	/// </summary>
	public static class GarbageCollector
	{
		public static void CollectGarbage()
		{
			GC.Collect();
			GC.WaitForPendingFinalizers();
			GC.Collect();
		}
	}
}
