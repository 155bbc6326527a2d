/*
 * Replaces a shape with a horizontal text box that has the same position and size on the same
 * slide. It deletes the original, applies formatting parsed from the JSON in `formats`, sets the
 * text, and returns a reference built from the new box's id and name and the slide's id.
 */
using System;
using DMInterfaces.Pitchbook.Models.PrimitivesApi;
using BelreVo.Utilities.Office.PowerPoint.Formatting;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.Utilities.Office.OiRemote.PowerPoint {
    public static class FormattedTextBoxInserter {
        public static ShapeRef ReplaceWithTextBox(Shape originalShape, string formats, string contents) {
            if (originalShape == null) throw new ArgumentNullException(nameof(originalShape));
            if (formats == null) throw new ArgumentNullException(nameof(formats));
            if (contents == null) throw new ArgumentNullException(nameof(contents));

            int x = originalShape.Parent.SlideID;
            float height = originalShape.Height;
            float width = originalShape.Width;
            float left = originalShape.Left;
            float top = originalShape.Top;

            Shape tb = originalShape.Parent.Shapes
                .AddTextbox(MsoTextOrientation.msoTextOrientationHorizontal, left, top, width, height);

            // The original is deleted before the formatting is parsed, so if `FromJson` or `Apply`
            // throws, the original is already gone and the unformatted text box stays on the
            // slide.
            originalShape.Delete();
            // Apply formating to textbox shape
            var shapeFormat = ShapeFormat.FromJson(formats);
            shapeFormat.Apply(tb);

            // Insert text
            tb.TextFrame.TextRange.Text = contents;
            return new ShapeRef(tb.Id.ToString(), tb.Name, x.ToString());
        }
    }
}
