/*
 * Base for formula breakdowns. A derived class fills ReferenceTokens, and ResolvedFormula joins
 * the tokens back into one string with each reference replaced by its value.
 */
using System.Collections.Generic;

namespace BelreVo.TaskPane.Lib
{
	public abstract class ReferenceFormulaBreakdownBase
	{
		public abstract string ReferenceOpen { get; }

		public abstract string ReferenceClose { get; }

		public abstract bool IsInvalidReferenceValueSetToReferenceName { get; }

		public List<ReferenceToken> ReferenceTokens { get; protected set; }

		public string ResolvedFormula
		{
			get
			{
				var resolvedString = "";

				// ReferenceTokens must be set before this is read; a reference token valued "5"
				// followed by a text token "+1" gives "5+1".
				foreach (var token in ReferenceTokens)
				{
					if (token.IsReference)
					{
						resolvedString += token.ReferenceValue;
					}
					else
					{
						resolvedString += token.Value;
					}
				}

				return resolvedString;
			}
		}
	}
}
