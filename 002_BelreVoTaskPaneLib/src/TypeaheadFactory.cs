/*
 * Maps a TypeaheadTypes value to a newly built and configured typeahead control by constructing
 * the matching wrapper and returning its TypeaheadControl.
 */
using System.Windows;
using System.Windows.Controls;
using BelreVo.Platform.Presentation.Typeahead;
using BelreVo.TaskPane.FuelService;
using BelreVo.Utilities.Atlas;
using SyneTia;

namespace BelreVo.TaskPane.Lib
{
	public static class TypeaheadFactory
	{
		public static IDWidgetWPFControl GetTypeahead(TypeaheadTypes type)
		{
			switch (type)
			{
				case TypeaheadTypes.FullFeaturedTypeahead:
					return new FullFeaturedTypeaheadControlWrapper().TypeaheadControl;
				case TypeaheadTypes.MinimalTypeahead:
					return new MinimalTypeaheadControlWrapper().TypeaheadControl;
				default:
					// The wrappers also yield null when offline or when construction failed, so
					// callers must check for null.
					return null;
			}
		}
	}
}
