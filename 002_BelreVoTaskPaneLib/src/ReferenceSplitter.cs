/*
 * Splits a reference from an arithmetic suffix at whichever of '+' or '-' comes first, so "A-B+C"
 * gives reference "A" and suffix "-B+C".
 */
namespace BelreVo.TaskPane.Lib
{
	// This prevents the value of IG.MKTCAP+ISSUE2.MKTCAP from parsing out the value of ISSUE2.MKTCAP as the reference
	public static class ReferenceSplitter
	{
		public static void ParseReferenceAndSuffix(string s, ref string reference, ref string suffix)
		{
			var positionOfPlusInput = s.IndexOf('+');
			var positionOfMinusInput = s.IndexOf('-');

			if (positionOfPlusInput != -1)
			{
				if (positionOfMinusInput == -1 || positionOfPlusInput < positionOfMinusInput)
				{
					ParseReferenceAndSuffix(s, '+', ref reference, ref suffix);
					return;
				}
			}
			if (positionOfMinusInput != -1)
			{
				if (positionOfPlusInput == -1 || positionOfMinusInput < positionOfPlusInput)
				{
					ParseReferenceAndSuffix(s, '-', ref reference, ref suffix);
					return;
				}
			}

			// With no sign, the whole string becomes the reference and suffix keeps whatever value
			// the caller passed in.
			reference = s;
		}

		private static void ParseReferenceAndSuffix(string input, char split, ref string reference, ref string suffix)
		{
			var splitter = new[] { split };

			var splitInput = input.Split(splitter, 2);

			reference = splitInput[0];

			// Split with a count of 2 keeps any later signs in the suffix. Only the suffix is
			// trimmed, so "A + 1" gives reference "A " and suffix "+1".
			suffix = split + splitInput[1].Trim();
		}
	}
}
