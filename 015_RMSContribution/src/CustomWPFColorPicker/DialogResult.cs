/*
 * Dialog outcomes as combinable flags: Ok is 1, Cancel 2.
 */
using System;

namespace CustomWPFColorPicker
{
	[Flags]
	public enum DialogResult
	{
		Ok = 1,
		Cancel = 2,
	}
}
