/*
 * Parses a JSON batch of slide changes and applies it to a PowerPoint presentation, producing one
 * OperationResult per slide action and per shape action. PerformOperations creates one
 * PowerPointUtilities whose name-to-slide and name-to-shape registries are shared by every
 * handler. When charts are created atomically it also creates a ScratchPresentation. It then sends
 * each slide to the create, modify, delete or duplicate handler according to its action. Each
 * slide handler runs its shape actions before appending its own result, so shape results precede
 * the slide result they belong to. An exception inside a handler is logged and becomes a Failure
 * result instead of ending the batch, while a JsonReaderException ends it and is recorded in
 * JsonReason.
 */
using System;
using System.Linq;
using Microsoft.Office.Interop.PowerPoint;
using Newtonsoft.Json;
using BelreVo.Utilities.Office.Finster.Attributes;
using BelreVo.Utilities.Office.Finster.Interfaces;
using BelreVo.Utilities.Office.Finster.JsonTypes;
using BelreVo.Utilities.Office.Finster.Operations;
using BelreVo.Utilities.Office.Finster.Types;
using BelreVo.Utilities.Office.Finster.Utilities;
using BelreVo.Utilities.Office.OiRemote.PowerPoint;
using BelreVo.Utilities.Office.OiRemote.Exceptions;
using BelreVo.Utilities.Office.PowerPoint;

namespace BelreVo.Utilities.Office.Finster.Services
{
    public static class PerformBatchPPTOperations
    {
        /// <summary>
        /// Passed to SafeMessage as the fallback text whenever an operation's failure reason is
        /// derived from an exception.
        /// </summary>
        private const string OperationErrorFallback = "An error occurred processing this operation.";

        /// <summary>
        /// Logs the exception and marks the given result as failed; the caller still has to add the
        /// result to the batch list.
        /// </summary>
        private static void SetFailure(OperationResult result, Exception ex)
        {
            OfficeLogger.Error(ex);
            result.Status = OperationStatus.Failure;
            result.FailureReason = ex.SafeMessage(OperationErrorFallback);
        }

        /// <summary>
        /// Returns a result in every case except exceptions outside the slide handlers other than
        /// JsonReaderException. A null chartCreateMethod falls back to Atomic.
        /// </summary>
        public static PerformBatchPPTOperationsResult PerformOperations(Presentation presentation, string json,
            ChartCreateMethod? chartCreateMethod = null)
		{
            // These starting values are what a caller sees when parsing fails, because the catch
            // below only sets the JSON fields.
            var ret = new PerformBatchPPTOperationsResult()
            {
                JsonReason = string.Empty,
                IsJsonParsed = false,
                IsEntireOperationSuccessful = false,
            };

            try
            {
                var u = new PowerPointUtilities(presentation, chartCreateMethod ?? ChartCreateMethod.Atomic);
                // Only Atomic chart creation gets a scratch presentation; otherwise null flows
                // into every ParseContext. The using declaration disposes it when the try block
                // ends, which is after the ID mappings have been filled.
                using var scratchPresentation = u.ChartCreateMethod == ChartCreateMethod.Atomic ? new ScratchPresentation(presentation) : null;
                var presentationModification = JsonUtilities.ParseFinsterJson(json);
                // Set as soon as parsing succeeds, so a later failure in a slide handler still
                // reports the JSON as parsed.
                ret.IsJsonParsed = true;

                foreach (var slide in presentationModification.Slides)
                {
                    // Optional supplies modify as the fallback action. An action value that
                    // matches none of the four cases is skipped and adds no result at all.
                    switch (slide.Action.Optional(ActionType.modify))
                    {
                        case ActionType.create:
                            CreateSlideOperation(slide, u, scratchPresentation, ret);
                            break;
                        case ActionType.modify:
                            ModifySlideOperation(slide, u, scratchPresentation, ret);
                            break;
                        case ActionType.delete:
                            DeleteSlideOperation(slide, u, ret);
                            break;
                        case ActionType.duplicate:
                            DuplicateSlideOperation(slide, u, scratchPresentation, ret);
                            break;
                    }
                }

                // All over an empty list is true, so a batch with no slides counts as successful.
                // A NotImplemented shape status also makes this false.
                ret.IsEntireOperationSuccessful = ret.OperationResults.All(x => x.Status == OperationStatus.Success);

                // Reached only when no JsonReaderException occurred; after a parse failure both
                // mapping dictionaries stay empty.
                u.FillInSlideIdMappings(ret.MappedSlideIds);
                u.FillInShapeIdMappings(ret.MappedShapeIds);            
            }
            catch (JsonReaderException ex)
            {
                OfficeLogger.Error(ex);
                ret.IsJsonParsed = false;
                ret.JsonReason = ex.SafeMessage("Failed to parse batch operations JSON.");
            }

			return ret;
		}

        /// <summary>
        /// Inserts a new slide using the slide master's custom layout at index 7. The 0-based
        /// request Index is turned into PowerPoint's 1-based position, so Index 0 becomes position
        /// 1 (the first slide). The slide is registered under slide.Id, and then its shape actions
        /// are run.
        /// </summary>
        private static void CreateSlideOperation(SlideModification slide, 
            PowerPointUtilities util, 
            ScratchPresentation scratch, 
            PerformBatchPPTOperationsResult result)
        {
            OperationResult ret = new OperationResult()
            {
                Action = "CreateSlide",
                SlideId = slide.GetNameOrIndex(),
                ShapeId = string.Empty,
                Status = OperationStatus.Success,
                FailureReason = string.Empty
            };
            try
            {
                var layout = util.GetPresentation.SlideMaster.CustomLayouts[7];
                var newSlide = util.GetPresentation.Slides.AddSlide(slide.Index + 1, layout);
                // AddSlide throws when this name is already registered. The slide result then
                // fails, and none of the slide's shape actions run, although the inserted slide
                // stays in the presentation.
                util.AddSlide(slide.Id, newSlide);

                if (slide.Shapes != null)
                {
                    foreach (var shape in slide.Shapes)
                    {
                        result.OperationResults.Add(PerformShapeOperations(slide, shape, util, scratch));
                    }
                }
            }
            catch (Exception e)
            {
                SetFailure(ret, e);
            }
            finally
            {
                // The finally block appends the slide result exactly once, after any shape
                // results, whether the slide step succeeded or failed.
                result.OperationResults.Add(ret);
            }
        }

        /// <summary>
        /// Changes nothing on the slide itself. Looking the slide up first means an unresolvable
        /// reference throws ArgumentException, which fails the slide result and skips all of its
        /// shape actions.
        /// </summary>
        private static void ModifySlideOperation(SlideModification slide,
            PowerPointUtilities util,
            ScratchPresentation scratch,
            PerformBatchPPTOperationsResult result)
        {
            OperationResult ret = new OperationResult()
            {
                Action = "ModifySlide",
                SlideId = slide.GetNameOrIndex(),
                ShapeId = string.Empty,
                Status = OperationStatus.Success,
                FailureReason = string.Empty
            };
            try
            {
                var foundSlide = util.GetSlide(slide);

                if (slide.Shapes != null)
                {
                    foreach (var shape in slide.Shapes)
                    {
                        result.OperationResults.Add(PerformShapeOperations(slide, shape, util, scratch));
                    }
                }
            }
            catch (Exception e)
            {
                SetFailure(ret, e);
            }
            finally
            {
                result.OperationResults.Add(ret);
            }
        }

        /// <summary>
        /// Copies the slide and applies the listed shape actions to the copy, not to the source
        /// slide.
        /// </summary>
        private static void DuplicateSlideOperation(SlideModification slide,
            PowerPointUtilities util,
            ScratchPresentation scratch,
            PerformBatchPPTOperationsResult result)
        {
            OperationResult ret = new OperationResult()
            {
                Action = "DuplicateSlide",
                SlideId = slide.GetNameOrIndex(),
                ShapeId = string.Empty,
                Status = OperationStatus.Success,
                FailureReason = string.Empty
            };
            try
            {
                var foundSlide = util.GetSlide(slide);
                // Duplicate returns a 1-based slide range, so [1] is the new copy.
                var dupedSlide = foundSlide.Duplicate()[1];
                // Without a DuplicatedSlideId the copy is named by its real numeric SlideID.
                // AddSlide skips numeric names, but GetSlide can still find the copy by scanning
                // for that ID.
                var newSlideId = slide.DuplicatedSlideId ?? dupedSlide.SlideID.ToString();
                util.AddSlide(newSlideId, dupedSlide);

                // A copy of the slide definition whose Id names the duplicate, so shape lookups
                // and results resolve against the new slide.
                var newSlideForContext = new SlideModification(slide) { Id = newSlideId };
                if (slide.Shapes != null)
                {
                    foreach (var shape in slide.Shapes)
                    {
                        result.OperationResults.Add(PerformShapeOperations(newSlideForContext, shape, util, scratch));
                    }
                }
            }
            catch (Exception e)
            {
                SetFailure(ret, e);
            }
            finally
            {
                result.OperationResults.Add(ret);
            }
        }

        /// <summary>
        /// Deletes the slide first. Every listed shape action then gets a Failure result without
        /// being run. When the slide cannot be found, no shape results are added, only the failed
        /// slide result.
        /// </summary>
        private static void DeleteSlideOperation(SlideModification slide,
            PowerPointUtilities util,
            PerformBatchPPTOperationsResult result)
        {
            OperationResult ret = new OperationResult()
            {
                Action = "DeleteSlide",
                SlideId = slide.GetNameOrIndex(),
                ShapeId = string.Empty,
                Status = OperationStatus.Success,
                FailureReason = string.Empty
            };
            try
            {
                var foundSlide = util.GetSlide(slide);
                foundSlide.Delete();

                if (slide.Shapes != null)
                {
                    foreach (var shape in slide.Shapes)
                    {
                        var opRes = new OperationResult()
                        {
                            ShapeId = shape.Id,
                            SlideId = slide.Id,
                            Action = shape.Action.ToString(),
                            Status = OperationStatus.Failure,
                            FailureReason = "Shape operation on deleted slide doesn't make sense"
                        };

                        result.OperationResults.Add(opRes);
                    }
                }
            }
            catch (Exception e)
            {
                SetFailure(ret, e);
            }
            finally
            {
                result.OperationResults.Add(ret);
            }
        }

        /// <summary>
        /// Runs one shape action and always returns its result; exceptions are turned into a
        /// Failure status. Status starts as NotImplemented and is replaced by whatever the
        /// operation map returns.
        /// </summary>
        private static OperationResult PerformShapeOperations(SlideModification slideModification, 
            ShapeModification shape,
            PowerPointUtilities util,
            ScratchPresentation scratch)
        {
            OperationResult ret = new OperationResult()
            {
                ShapeId = shape.Id,
                SlideId = slideModification.GetNameOrIndex(),
                Action = shape.Action.ToString(),
                Status = OperationStatus.NotImplemented,
                FailureReason = string.Empty
            };

            try
            {
                // A new context is created for each shape, so the consumed flags never carry over
                // from one shape to the next.
                var context = new ParseContext()
                {
                    Scratch = scratch
                };

                string idToUse = shape.Id;
                // For duplicate, the shape is copied first and registered under a new name. Every
                // later step then targets the copy through idToUse.
                if (shape.Action == ActionType.duplicate)
                {
                    var foundShape = util.GetShape(slideModification, shape.Id);
                    if (foundShape == null)
                    {
                        throw new ArgumentException($"Couldn't locate shape with ID {shape.Id} on slide to duplicate");
                    }

                    var dupedShape = PowerPointShapeAdder.AddCopyOfShape(foundShape);
                    if (dupedShape == null)
                    {
                        throw new ArgumentException($"Failed to duplicate shape");
                    }

                    if (!string.IsNullOrEmpty(shape.DuplicatedShapeId))
                    {
                        idToUse = shape.DuplicatedShapeId;
                    }
                    else
                    {
                        // A random GUID means the caller can only learn the copy's name from
                        // MappedShapeIds.
                        idToUse = Guid.NewGuid().ToString();
                    }

                    // Throws when the chosen name is already registered, for example when two
                    // duplicate actions use the same DuplicatedShapeId.
                    util.AddShape(idToUse, dupedShape);
                }
                ret.Status = OperationsMap.PerformOperations(shape, util, slideModification, idToUse, shape.Action, context);

                // The catch-all's status replaces the earlier one, so Success followed by a
                // failing catch-all ends as Failure. A NotImplemented status can likewise be
                // replaced.
                if (ret.Status != OperationStatus.Failure)
                {
                    // These need to run last
                    var catchAll = OperationsMap.GetOperation("TopLevelCatchAll");
                    ret.Status = catchAll.Perform(util, slideModification, idToUse, shape, shape.Action, context);
                }
            }
            catch (Exception e)
            {
                SetFailure(ret, e);
            }

            return ret;
        }
	}
}
