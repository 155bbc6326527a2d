using System.ComponentModel;

namespace ScriptBuilder
{
	/// <summary>
	/// The different types of output supported by the scatter script output
	/// </summary>
	public enum OutputType
	{
		/// <summary>
		/// NONE is -1 so PRINT starts at 0, with PDF 1, SPREADSHEET 2 and DOCUMENT 3; inserting a
		/// member shifts every later value.
		/// </summary>
		NONE = -1,
		PRINT,
		PDF,
		SPREADSHEET,
		DOCUMENT
	}

	/// <summary>
	/// The different types of separation
	/// ITEM:	Each item is separated by requested action (i.e. Item 1 -> Item 2 -> Item 3 -> etc.)
	/// ID:		Each ID has that same action done across each item (i.e. Item 1 Action Chain -> Item 2 Action Chain -> etc.)
	/// ACTION:	Every item is processed for a given action (i.e. Item1, Item2, Item3 -> Action 1 ... Item1, Item2, Item3 -> Action 2 -> etc)
	///
	/// NOTE:	These must match the separation actions order in Output.xml enumerator pairs!!
	/// </summary>
	public enum SeparateByType
	{
		/// <summary>
		/// Values run ITEM 0, ID 1, ACTION 2, so reordering members changes their numbers and
		/// breaks the Output.xml pairing.
		/// </summary>
		[Description("Item")]
		ITEM,
		[Description("ID")]
		ID,
		[Description("Action")]
		ACTION
	}

	/// <summary>
	/// The different actions that can be taken for sorting rows.
	/// </summary>
	public enum SortType
	{
		/// <summary>
		/// NONE is 0, so an unset SortType defaults to no sorting.
		/// </summary>
		[Description("N/A")]
		NONE,
		[Description("SEC.ID > A to Z")]
		ID_ASC,
		[Description("SEC.ID > Z to A")]
		ID_DESC,
		[Description("NAME > A to Z")]
		NAME_ASC,
		[Description("NAME > Z to A")]
		NAME_DESC
	}
}
