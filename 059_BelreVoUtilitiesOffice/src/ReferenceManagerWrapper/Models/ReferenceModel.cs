/*
 * Holds a reference's name, value and description. Only the three-argument constructor uppercases
 * the name, and Equals compares all three fields with an ordinal, case-sensitive check.
 */
using System;

namespace BelreVo.Utilities.Office.ReferenceManagerWrapper.Models
{
	public class ReferenceModel
	{
		public string Name;
		public string Value;
		public string Description;

        public ReferenceModel()
        {}

		public ReferenceModel(string newName, string newValue, string newDescription="")
		{
			// Uses the current culture, and a null name throws here.
			Name = newName.ToUpper();
			Value = newValue;
			Description = newDescription;
		}

		public override string ToString()
		{
			return string.Format("Name:{0} | Value:{1} | Description:{2}",Name, Value, Description);
		}

		public bool Equals(ReferenceModel other)
		{
			return String.Equals(Name, other.Name) &&
				   String.Equals(Value, other.Value) &&
				   String.Equals(Description, other.Description);
		}
	}
}
