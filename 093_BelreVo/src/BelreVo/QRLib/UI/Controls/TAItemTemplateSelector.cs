/*
 * Chooses the data template for a list entry. A TAItem is tested in a fixed order: a null id gives
 * the section template, then the index, equity and series flags are checked, and the plain item
 * template is the fallback; anything that is not a TAItem goes to the base selector.
 */
using System.Windows;
using System.Windows.Controls;

namespace BelreVo.QRLib.UI.Controls
{
	class TAItemTemplateSelector : DataTemplateSelector
	{
		public DataTemplate TASectionTemplate { get; set; }
		public DataTemplate TAItemTemplate { get; set; }
        public DataTemplate TAItemIndexTemplate { get; set; }
        public DataTemplate TAItemEquityTemplate { get; set; }
        public DataTemplate TAItemSeriesTemplate { get; set; }
		
		public override DataTemplate SelectTemplate(object item, DependencyObject container)
		{
			if(item is TAItem)
			{
				if((item as TAItem).id == null)
				{
					return TASectionTemplate;
				}
				else if((item as TAItem).isindex)
				{
                    return TAItemIndexTemplate;
				}
                else if((item as TAItem).isequity)
                {
                    return TAItemEquityTemplate;
                }
                else if ((item as TAItem).isseries)
                {
                    return TAItemSeriesTemplate;
                }
				else
				{
					return TAItemTemplate;
				}
			}
			return base.SelectTemplate(item, container);
		}
	}
}
