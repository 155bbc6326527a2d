using System;
namespace BelreVo.TaskPane.Lib
{
	/// <summary>
	/// Plain mutable wrapper; equality is by reference since Equals and GetHashCode are not
	/// overridden.
	/// </summary>
	public class UniqueString
	{
		private string _text;

		/// <summary>Unique</summary>
		public string Text
		{
			get { return _text; }
			set { _text = value; }
		}

		/// <summary>
		/// Constructor initializing the UniqueString with a given value
		/// </summary>
		public UniqueString(string value)
		{
			Text = value;
		}

		/// <summary>
		/// Empty constructor that initializes the string to be empty too.
		/// </summary>
		public UniqueString()
		{
			// Defaults to empty rather than null, so ToString never returns null from this
			// constructor.
			Text = String.Empty;
		}

		public override string ToString()
		{
			return Text;
		}
	}
}
