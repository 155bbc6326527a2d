/*
 * Applies bullet settings to a shape's whole text as one of the formatters that ShapeFormat runs.
 * Apply does nothing for a shape without a text frame and requires Type to name a PpBulletType
 * value. The remaining settings are written only when they are given.
 */
using System;
using Microsoft.Office.Interop.PowerPoint;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;

namespace BelreVo.Utilities.Office.PowerPoint.Formatting
{
	using Office = Microsoft.Office.Core;

	public class BulletFormat : IFormatter
	{
		public string Style { get; set; } // Variations of standard numbering bullets
		public int? Character { get; set; } // Unicode bullet character
		public string Font { get; set; }
		public string Type { get; set; } // "ppBulletNone", "ppBulletUnnumbered", "ppBulletNumbered"
		public int? ColorRBG { get; set; } // RGB for font
		public float? Size { get; set; } // 25-400 (percentage of text size)

		public virtual void Apply(Shape shape)
		{
			// If shape does not not have a TextFrame, simply return
			if (shape.HasTextFrame != Office.MsoTriState.msoTrue)
				return;

			var paragraphFormat = shape.TextFrame.TextRange.ParagraphFormat;
			var bullet = paragraphFormat.Bullet;

			// A null or unknown Type throws here, before the bullet is changed.
			if (!Enum.TryParse<PpBulletType>(Type, out var bulletType))
			{
				throw new ArgumentException("Invalid bullet type which must be specified: " + Type);
			}

			bullet.Type = bulletType;

			// With bullets turned off, the character, style, color, size and font settings are all
			// skipped.
			if (bulletType == PpBulletType.ppBulletNone)
				return;

			if (bulletType == PpBulletType.ppBulletUnnumbered)
			{
				if (Character != null)
					bullet.Character = Character.Value;
			}
			else if (bulletType == PpBulletType.ppBulletNumbered)
			{
				if (!string.IsNullOrEmpty(this.Style))
					bullet.Style = (PpNumberedBulletStyle)Enum.Parse(typeof(PpNumberedBulletStyle), Style);
			}

			if (ColorRBG != null)
				bullet.Font.Color.RGB = ColorRBG.Value;

			if (Size != null)
				bullet.RelativeSize = Size.Value / 100f;

			if (!string.IsNullOrEmpty(Font))
				bullet.Font.Name = Font;
		}
	}
}
