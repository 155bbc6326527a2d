/*
 * Chooses the container style for each list entry: a TAItem with a null id gets the section style,
 * and every other TAItem gets the item style.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.QRLib.UI.Controls
{
	class TAItemStyleSelector : StyleSelector
	{
		public Style TASectionStyle { get; set; }
		public Style TAItemStyle { get; set; }
		
		public override Style SelectStyle(object item, DependencyObject container)
		{
			if((item as TAItem).id == null)
			{
				return TASectionStyle;
			}
			else
			{
				return TAItemStyle;
			}
		}
	}
}
