/*
 * Inserts, replaces or deletes a picture whose image data arrives as a base64 string. The data is
 * decoded into a temporary file, and the picture is added from that file. The file is deleted in a
 * finally block, whether or not insertion succeeds. Create uses the mandatory geometry from the
 * JSON. Modify and duplicate put a new picture in the old shape's box, delete the old shape, and
 * repoint the registered id to the new one. The text and font-format flags are set for every
 * action before dispatch.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.PowerPoint;
using Shape = DocumentFormat.OpenXml.Drawing.Charts.Shape;

namespace BelreVo.Utilities.Office.Finster.Operations
{
    class ImageBase64 : IFinsterShapeOperation
    {
        public string OperationName
        {
            get { return GetType().Name; }
        }

        public OperationStatus Perform(PowerPointUtilities powerPointUtils, SlideModification slideModification, string shapeId,
                                    IFinsterOperationContainer container, ActionType action, ParseContext context)
        {
            var shapeModification = container as ShapeModification;
            if (shapeModification == null)
                throw new ArgumentException("Unexpected container type " + container.GetType().Name);

            // These flags are set before the switch, so they hold even for delete and even when a
            // later step throws.
            context.TextConsumed = true;
            context.FontFormatConsumed = true;

            switch (action)
            {
                case ActionType.create:
                    return CreatePicture(powerPointUtils, slideModification, shapeModification);
                
                case ActionType.modify:
                case ActionType.duplicate: // just foolproofing
                    // Replacement looks up the shape by shapeOperation.Id and keeps its position
                    // and size.
                    return ReplacePicture(powerPointUtils, slideModification, shapeModification);

                case ActionType.delete:
                    powerPointUtils.GetShape(slideModification, shapeId).Delete();
                    return OperationStatus.Success;

                default:
                    // Any action value not handled above throws an ArgumentException.
                    throw new ArgumentException($"Unsupported action: {shapeModification.Action}");
            }
        }

        private static OperationStatus CreatePicture(PowerPointUtilities powerPointUtils, SlideModification slideModification, ShapeModification shapeOperation)
        {
            var slide = powerPointUtils.GetSlide(slideModification);
            // The temporary file is written before the try block. If the base64 is invalid,
            // DownloadToTempFile throws before any file exists, so there is nothing to clean up.
            var filePath = DownloadToTempFile(shapeOperation.ImageBase64);

            try
            {
                // LinkToFile msoFalse and SaveWithDocument msoTrue embed a copy of the image in
                // the presentation. That is why the temporary file can be deleted right
                // afterwards.
                Microsoft.Office.Interop.PowerPoint.Shape shape = slide.Shapes.AddPicture(filePath,
                    MsoTriState.msoFalse, MsoTriState.msoTrue,
                    JsonUtilities.Mandatory<float>(shapeOperation.Left, "left"),
                    JsonUtilities.Mandatory<float>(shapeOperation.Top, "top"),
                    JsonUtilities.Mandatory<float>(shapeOperation.Width, "width"),
                    JsonUtilities.Mandatory<float>(shapeOperation.Height, "height"));
                powerPointUtils.AddShape(shapeOperation.Id, shape);
            }
            finally
            {
                // Runs whether or not AddPicture or AddShape throws, so no temporary file is left
                // behind.
                File.Delete(filePath);
            }

            return OperationStatus.Success;
        }

        private static OperationStatus ReplacePicture(PowerPointUtilities powerPointUtils, SlideModification slideModification, ShapeModification shapeOperation)
        {
            var slide = powerPointUtils.GetSlide(slideModification);
            var oldShape = powerPointUtils.GetShape(slideModification, shapeOperation.Id);
            var filePath = DownloadToTempFile(shapeOperation.ImageBase64);

            try
            {
                // The new picture takes the old shape's left, top, width and height, and is scaled
                // to fill exactly that box.
                Microsoft.Office.Interop.PowerPoint.Shape shape = slide.Shapes.AddPicture(filePath,
                    MsoTriState.msoFalse, MsoTriState.msoTrue, oldShape.Left, oldShape.Top, oldShape.Width, oldShape.Height);
                // The old shape is deleted only after the new picture has been added. If
                // AddPicture fails, the original picture stays on the slide and the registered id
                // is unchanged.
                oldShape.Delete();
                powerPointUtils.UpdateShape(shapeOperation.Id, shape);
            } 
            finally
            {
                File.Delete(filePath);
            }

            return OperationStatus.Success;
        }

        private static string DownloadToTempFile(string base64)
        {
            byte[] bytes = null;
            // The file name is a new GUID in the temp directory, with no extension, so concurrent
            // calls do not overwrite each other's files.
            var filePath = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString());

            try
            {
                // Malformed base64 is rethrown as an ArgumentException before any file is created.
                bytes = Convert.FromBase64String(base64);
            }
            catch (FormatException)
            {
                throw new ArgumentException("Expected imageBase64 to contain base64");
            }

            // The using block closes the stream, so the bytes are flushed to disk before
            // AddPicture reads the file.
            using (var fileStream = File.Create(filePath))
            {
                fileStream.Write(bytes, 0, bytes.Length);
            }

            return filePath;
        }
    }
}
