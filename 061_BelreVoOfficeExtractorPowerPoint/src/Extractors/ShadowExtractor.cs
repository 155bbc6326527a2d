/*
 * Converts a PowerPoint or Office COM shadow into the schema ShadowFormat. Every property is read
 * through ComSafeAccessor, so a read that fails leaves only that field empty. Out-of-range
 * transparency, blur or size discards the whole shadow. Tri-state flags become nullable booleans,
 * and enum values are mapped by EffectEnumConverter. The table-background overload forwards to the
 * PowerPoint overload.
 */
using BelreVo.OfficeExtractor.PowerPoint.Core.Schema;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Converters;
using BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Helpers;
using Microsoft.Office.Core;
using ShadowFormat = BelreVo.OfficeExtractor.PowerPoint.Core.Schema.ShadowFormat;

namespace BelreVo.OfficeExtractor.PowerPoint.OfficeInterop.Extractors
{
    using PowerPoint = Microsoft.Office.Interop.PowerPoint;

    internal static class ShadowExtractor
    {
		/// <summary>
		/// Returns null for a null input or when the range check fails, and otherwise returns a
		/// filled ShadowFormat whose unreadable fields stay null.
		/// </summary>
		public static ShadowFormat Extract(PowerPoint.ShadowFormat shadowFormat)
		{
			if (shadowFormat == null)
			{
				return null;
			}

			var transparency = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Transparency);
			var blur = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Blur);
			var size = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Size);
			// These are lifted comparisons, so a null value gives false and passes the check,
			// while a reading such as transparency 1.2 or blur -3 returns null for the entire
			// shadow.
			if (transparency < 0.0f || transparency > 1.0f || blur < 0.0f || size < 0.0f)
			{
				return null;
			}

			var foreColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => shadowFormat.ForeColor));

			var result = new ShadowFormat
			{
				Blur = blur,
				Transparency = transparency,
				OffsetX = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.OffsetX),
				OffsetY = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.OffsetY),
				ForeColor = foreColor,
				Size = size,
			};
			// Only msoTrue maps to true; any other tri-state value, such as msoFalse or msoMixed,
			// gives false, and an unreadable property stays null.
			result.RotateWithShape = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.RotateWithShape)?.Equals(MsoTriState.msoTrue);
			result.Visible = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Visible)?.Equals(MsoTriState.msoTrue);
			result.Obscured = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Obscured)?.Equals(MsoTriState.msoTrue);
			result.Style = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Style)
				.ConvertIfHasValue(EffectEnumConverter.ConvertShadowStyle);
			result.Type = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Type)
				.ConvertIfHasValue(EffectEnumConverter.ConvertShadowType);

			return result;
		}

		/// <summary>
		/// Follows the same steps and rules as the PowerPoint overload, but takes the shared Office
		/// core shadow type.
		/// </summary>
		public static ShadowFormat Extract(Microsoft.Office.Core.ShadowFormat shadowFormat)
		{
			if (shadowFormat == null)
			{
				return null;
			}

			var transparency = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Transparency);
			var blur = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Blur);
			var size = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Size);
			if (transparency < 0.0f || transparency > 1.0f || blur < 0.0f || size < 0.0f)
			{
				return null;
			}

			var foreColor = ColorExtractor.ExtractColorFormat(ComSafeAccessor.TryGet(() => shadowFormat.ForeColor));

			var result = new ShadowFormat
			{
				Blur = blur,
				Transparency = transparency,
				OffsetX = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.OffsetX),
				OffsetY = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.OffsetY),
				ForeColor = foreColor,
				Size = size,
			};
			result.RotateWithShape = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.RotateWithShape)?.Equals(MsoTriState.msoTrue);
			result.Visible = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Visible)?.Equals(MsoTriState.msoTrue);
			result.Obscured = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Obscured)?.Equals(MsoTriState.msoTrue);
			result.Style = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Style)
				.ConvertIfHasValue(EffectEnumConverter.ConvertShadowStyle);
			result.Type = ComSafeAccessor.TryGetAsNullable(() => shadowFormat.Type)
				.ConvertIfHasValue(EffectEnumConverter.ConvertShadowType);

			return result;
		}

		/// <summary>
		/// A null background returns null; otherwise reading background.Shadow and converting it
		/// both run inside ComSafeAccessor.TryGet.
		/// </summary>
		internal static ShadowFormat Extract(PowerPoint.TableBackground background)
		{
			return background == null ? null : ComSafeAccessor.TryGet(() => Extract(background.Shadow));
		}
	}
}
