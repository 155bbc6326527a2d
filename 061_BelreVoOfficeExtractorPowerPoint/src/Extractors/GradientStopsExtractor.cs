/*
 * Turns an Office gradient-stop collection into a list of schema GradientStop objects. It reads
 * the count first, then each stop, then that stop's color, position and transparency, with every
 * read going through ComSafeAccessor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using GradientStop = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.GradientStop;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
	internal static class GradientStopsExtractor
	{
		[CanBeNull]
		public static List<GradientStop> Extract([CanBeNull] Microsoft.Office.Core.GradientStops gradientStops)
		{
			// When the collection is null or its count read yields null, the method returns null.
			// So null means unknown, while an empty list means zero stops.
			int? count = ComSafeAccessor.TryGet(() => gradientStops?.Count);

			if (count == null || gradientStops == null)
			{
				return null;
			}

			List<GradientStop> list = new List<GradientStop>();

			if (count == 0)
			{
				return list;
			}

			// Office collections are indexed from 1, so the loop runs from 1 to count inclusive;
			// for a count of 3 it reads items 1, 2 and 3.
			for (int i = 1; i <= count; i++)
			{
				Microsoft.Office.Core.GradientStop interopGradientStop = ComSafeAccessor.TryGet(() => gradientStops[i]);

				if (interopGradientStop == null)
				{
					// A null placeholder keeps positions aligned, so list entry k-1 still matches
					// source stop k.
					list.Add(null);
				}
				else
				{
					GradientStop gradientStop = new GradientStop
					{
						Color = ComSafeAccessor
							.TryGet(() => interopGradientStop.Color)
							.ExtractColorFormat(),

						Position = ComSafeAccessor
							.TryGetAsNullable(() => interopGradientStop.Position),

						Transparency = ComSafeAccessor
							.TryGetAsNullable(() => interopGradientStop.Transparency)
					};

					list.Add(gradientStop);
				}
			}

			return list;
		}
	}
}
