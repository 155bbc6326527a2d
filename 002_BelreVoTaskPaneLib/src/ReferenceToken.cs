/*
 * One piece of a formula, filled in by the two factory methods through private setters. Text
 * tokens leave ReferenceValue null; reference tokens carry the value that ResolvedFormula puts in
 * place of Value.
 */
namespace BelreVo.TaskPane.Lib
{
	public class ReferenceToken
	{
		public static ReferenceToken NewTextToken(string value)
		{
			return new ReferenceToken { Value = value, IsReference = false };
		}

		public static ReferenceToken NewReferenceToken(string value, string referenceValue)
		{
			return new ReferenceToken {Value = value, IsReference = true, ReferenceValue = referenceValue };
		}
		
		public string Value { get; private set; }

		public bool IsReference { get; private set; }

		public string ReferenceValue { get; private set; }
	}
}
