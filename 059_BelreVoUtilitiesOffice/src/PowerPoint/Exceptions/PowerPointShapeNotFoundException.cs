/*
 * Exception whose message is built from an optional shape id and name before the base constructor
 * runs.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using BelreVo.Utilities.Office.OiRemote.Exceptions;

namespace BelreVo.Utilities.Office.PowerPoint.Exceptions
{
	[ExcludeFromCodeCoverage]
	[SafeClientMessage]
	public class PowerPointShapeNotFoundException : Exception
	{
		public PowerPointShapeNotFoundException(int? shapeId = null, string shapeName = null)
			: base(BuildMessage(shapeId, shapeName))
		{
		}

		/// <summary>
		/// Static because it runs inside the base-constructor call; a name without an id is
		/// ignored, e.g. (null, "Title") gives "Shape not found." and (5, null) gives "Shape with
		/// ID 5 was not found."
		/// </summary>
		private static string BuildMessage(int? shapeId, string shapeName)
		{
			if (!shapeId.HasValue)
			{
				return "Shape not found.";
			}

			if (string.IsNullOrEmpty(shapeName))
			{
				return $"Shape with ID {shapeId.Value} was not found.";
			}

			return $"Shape with ID {shapeId.Value} and Name '{shapeName}' was not found.";
		}
	}
}
