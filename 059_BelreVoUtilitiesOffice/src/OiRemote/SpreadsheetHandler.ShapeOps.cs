/*
 * Applies position and size changes to Excel shapes and deletes shapes through Excel interop. A
 * modification finds the workbook, then the sheet, then the shape by id, and sets top, left, width
 * and height one at a time. Failures are added to a list the caller passes in, not thrown, so one
 * bad property or shape does not stop the rest. Deletion reports its outcome in a
 * DeleteShapeResult that carries an error message on failure.
 */
using System;
using System.Collections.Generic;
using BelreVo.Utilities.Office.Excel;
using BelreVo.Utilities.Office.Excel.Exceptions;
using BelreVo.Utilities.Office.OiRemote.Excel.Models;
using BelreVo.Utilities.Office.OiRemote.Interfaces;

namespace BelreVo.Utilities.Office.OiRemote
{
	public partial class SpreadsheetHandler : ISpreadsheetHandler
	{
		private void ApplyShapeModification(ModifyShape modification, List<ModifyShapeError> errors)
		{
			// This check sits outside the try, so a null list throws to the caller instead of
			// being recorded.
			if (errors == null)
			{
				throw new ArgumentNullException(nameof(errors));
			}

			try
			{
				if (modification.Shape == null)
				{
					errors.Add(new ModifyShapeError(
						"InvalidArgument",
						"shape is required",
						modification
					));
					// Returning here keeps the lookup below from dereferencing a null Shape.
					return;
				}

				var targetSheet = WorkbookHelper.GetTargetSheet(
					GetTargetWorkbook(modification.Shape.WorkbookName),
					modification.Shape.SheetName
				);
				var shape = ExcelShapeFinder.FindShape(modification.Shape.Id, targetSheet.Shapes);
				if (shape == null)
				{
					// Throwing lets the catch below record the error under its own code,
					// ExcelShapeNotFoundError, rather than InternalError.
					throw new ExcelShapeNotFoundException(modification.Shape.Id);
				}

				ApplyAllShapeProperties(modification, shape, errors);

			}
			catch (ExcelShapeNotFoundException ex)
			{
				errors.Add(new ModifyShapeError(
					"ExcelShapeNotFoundError",
					ex.Message,
					modification
				));
			}
			catch (Exception ex)
			{
				errors.Add(new ModifyShapeError(
					"InternalError",
					ex.Message,
					modification
				));
			}
		}

		private static void ApplyAllShapeProperties(
			ModifyShape modification,
			Microsoft.Office.Interop.Excel.Shape shape,
			List<ModifyShapeError> errors)
		{
			// Each property has its own try, so if setting top fails, left, width and height are
			// still tried. Values left null are skipped.
			TryApplyShapeProperty(modification, "top", () =>
			{
				if (modification.Top.HasValue)
				{
					shape.Top = modification.Top.Value;
				}
			}, errors);

			TryApplyShapeProperty(modification, "left", () =>
			{
				if (modification.Left.HasValue)
				{
					shape.Left = modification.Left.Value;
				}
			}, errors);

			TryApplyShapeProperty(modification, "width", () =>
			{
				if (modification.Width.HasValue)
				{
					shape.Width = modification.Width.Value;
				}
			}, errors);

			TryApplyShapeProperty(modification, "height", () =>
			{
				if (modification.Height.HasValue)
				{
					shape.Height = modification.Height.Value;
				}
			}, errors);
		}

		private static void TryApplyShapeProperty(
			ModifyShape modification,
			string propertyName,
			Action action,
			List<ModifyShapeError> errors)
		{
			try
			{
				action();
			}
			catch (Exception ex)
			{
				// The context keeps only the property that failed. For example, a width of 200
				// that fails is reported with Shape and Width = 200, and Top, Left and Height
				// null.
				var errorContext = BuildShapeErrorContext(modification, propertyName);
				errors.Add(new ModifyShapeError(
					"InternalError",
					ex.Message,
					errorContext
				));
			}
		}

		private static ModifyShape BuildShapeErrorContext(ModifyShape original, string propertyName)
		{
			var context = new ModifyShape
			{
				Shape = original.Shape
			};

			// The case labels must match the strings passed in ApplyAllShapeProperties. An unknown
			// name gives a context that holds only Shape.
			switch (propertyName)
			{
				case "top":
					context.Top = original.Top;
					break;
				case "left":
					context.Left = original.Left;
					break;
				case "width":
					context.Width = original.Width;
					break;
				case "height":
					context.Height = original.Height;
					break;
			}

			return context;
		}
		
		public DeleteShapeResult DeleteShape(ShapeRef shapeRef)
		{
			try
			{
				if (shapeRef == null)
				{
					return new DeleteShapeResult("Shape cannot be null.");
				}
				var object_model = new ExcelApplication(_excelInteropApp);
				// Anything this throws is caught below and returned as the result's message.
				ThrowIfBusyOrInEditMode(object_model);
				
				var targetSheet = WorkbookHelper.GetTargetSheet(
					GetTargetWorkbook(shapeRef.WorkbookName),
					shapeRef.SheetName
				);
				var shape = ExcelShapeFinder.FindShape(shapeRef.Id, targetSheet.Shapes);
				if (shape == null)
				{
					throw new ExcelShapeNotFoundException(shapeRef.Id);
				}

				shape.Delete();
				// The parameterless result marks success. Every failure path returns a message
				// instead.
				return new DeleteShapeResult();
                    
			}
			catch (Exception ex)
			{
				return new DeleteShapeResult(ex.Message);
			}
		}
	}
}
