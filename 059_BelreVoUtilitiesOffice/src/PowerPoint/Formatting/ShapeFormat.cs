/*
 * Groups the four formatters, usually deserialized from JSON, and applies them to one shape in a
 * fixed order: text frame, font, bullet, then paragraph.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.PowerPoint.Interfaces;
using Microsoft.Office.Interop.PowerPoint;
using Newtonsoft.Json;


namespace BelreVo.Utilities.Office.PowerPoint.Formatting
{
	public class ShapeFormat : IFormatter
	{
		public TextFrameFormat TextFrameFormat { get; set; }
		public FontFormat FontFormat { get; set; }
		public ParagraphFormat ParagraphFormat { get; set; }
		public BulletFormat BulletFormat { get; set; }

		public static ShapeFormat FromJson(string json)
		{
			return JsonConvert.DeserializeObject<ShapeFormat>(json);
		}


		public void Apply(Shape shape)
		{
			var errors = new List<Exception>();

			// Every formatter runs even after an earlier one fails, so changes already made stay
			// applied. A null formatter throws NullReferenceException, which is collected like any
			// other error.
			foreach (var item in new IFormatter[] { TextFrameFormat, FontFormat, BulletFormat, ParagraphFormat })
			{
				try
				{
					item.Apply(shape);
				}
				catch (Exception ex)
				{
					errors.Add(ex);
				}
			}
			if (errors.Count > 0)
			{
				// All collected failures are thrown together once every formatter has been tried.
				throw new AggregateException("Error applying some formats", errors);
			}
		}
	} //ShapeFormat
} //namespace
