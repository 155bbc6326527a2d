/*
 * Maps a PowerPoint line format, or the line of a shape, onto the schema LineFormat. Each property
 * is read separately through ComSafeAccessor. Colors pass through ExtractColorFormat, and enum
 * values go to ConvertIfHasValue with a converter from LineEnumConverter or FillEnumConverter. The
 * shape overload is a thin guard that delegates to the LineFormat overload. A property read that
 * yields nothing leaves only that property null.
 */
using System;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
	internal static class LineFormatExtractor
	{
		/// <summary>
		/// Returns null only for a null input; otherwise it always builds a result, though any of
		/// its properties may be null.
		/// </summary>
		public static Core.Schema.LineFormat Extract([CanBeNull] Microsoft.Office.Interop.PowerPoint.LineFormat interopLine)
		{
			if (interopLine == null)
			{
				return null;
			}

			// Begin and end arrowheads are read independently, but each pair uses the same
			// converter for style, length and width.
			Core.Schema.LineFormat lineFormat = new Core.Schema.LineFormat
			{
				ForeColor = ComSafeAccessor
					.TryGet(() => interopLine.ForeColor)
					.ExtractColorFormat(),

				BackColor = ComSafeAccessor
					.TryGet(() => interopLine.BackColor)
					.ExtractColorFormat(),

				Transparency = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.Transparency),

				Weight = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.Weight),

				Style = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.Style)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineStyle),

				DashStyle = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.DashStyle)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineDashStyle),

				Pattern = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.Pattern)
					.ConvertIfHasValue(FillEnumConverter.ConvertPatternType),

				BeginArrowheadStyle = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.BeginArrowheadStyle)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadStyle),

				EndArrowheadStyle = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.EndArrowheadStyle)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadStyle),

				BeginArrowheadLength = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.BeginArrowheadLength)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadLength),

				EndArrowheadLength = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.EndArrowheadLength)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadLength),

				BeginArrowheadWidth = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.BeginArrowheadWidth)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadWidth),

				EndArrowheadWidth = ComSafeAccessor
					.TryGetAsNullable(() => interopLine.EndArrowheadWidth)
					.ConvertIfHasValue(LineEnumConverter.ConvertLineArrowheadWidth)
			};

			// Visible is an MsoTriState rather than a bool, so it is read and mapped after the
			// initializer.
			MsoTriState? interopVisibility = ComSafeAccessor.TryGetAsNullable(() => interopLine.Visible);

			// Only msoTrue becomes true; msoFalse or any other tri-state value becomes false, and
			// a read that yields null stays null.
			lineFormat.Visible = interopVisibility == null
				? (bool?) null
				: interopVisibility.Value.Equals(MsoTriState.msoTrue);

			return lineFormat;
		}

		[CanBeNull]
		internal static Core.Schema.LineFormat Extract([CanBeNull] Microsoft.Office.Interop.PowerPoint.Shape interopShape)
		{
			// The whole call, including reading Shape.Line, is wrapped in TryGet, so the Line read
			// itself goes through ComSafeAccessor too.
			return interopShape == null
				? null
				: ComSafeAccessor.TryGet(() => Extract(interopShape.Line));
		}
	}
}
