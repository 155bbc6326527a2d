/*
 * Hides a column by setting its width to 0; showing sets NaN so it sizes automatically.
 */
using System;
using System.Windows.Controls;

namespace RMSContribution.Controls
{
	public class OptionalGridViewColumn : GridViewColumn
	{
		public bool Display
		{
			get { return (this.Width != 0); }
			set
			{
				if (value)
				{
					this.Width = Double.NaN;
				}
				else
				{
					this.Width = 0;
				}
			}
		}
	}
}
