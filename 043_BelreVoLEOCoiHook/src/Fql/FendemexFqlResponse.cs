namespace BelreVo.LEO.CoiHook.Fql
{
	/// <summary>
	/// Contains results of an =FDS fql request.
	/// </summary>
	internal class FendemexFqlResponse : FqlResponse
	{
		public FendemexFqlResponse(object result = null, object hyperlink = null)
			: base(ReplaceNaWithNull(result), hyperlink) {}

		private static bool ElementIsNa(object element)
		{
			// Treats a null element or the string "@NA" as not available.
			return element == null || (element is string && (string) element == "@NA");
		}

		// NA check is needed because FQL returns NA elements even with RETURN_NA False.
		// Nevermind, RETURN_NA doesn't work in FENDEMEX3 at all.
		private static object ReplaceNaWithNull(object result)
		{
			if (result == null)
			{
				return null;
			}
			// Arrays are changed in place, so the caller's array is modified too.
			if (result is object[,])
			{
				var table = result as object[,];
				for (var r = 0; r < table.GetLength(0); r++)
				{
					for (var c = 0; c < table.GetLength(1); c++)
					{
						if (ElementIsNa(table[r, c]))
						{
							table[r, c] = null;
						}
					}
				}
			}
			else if (result is object[])
			{
				var list = result as object[];
				for (var i = 0; i < list.Length; i++)
				{
					if (ElementIsNa(list[i]))
					{
						list[i] = null;
					}
				}
			}
			else if (ElementIsNa(result))
			{
				result = null;
			}
			return result;
		}
	}
}
