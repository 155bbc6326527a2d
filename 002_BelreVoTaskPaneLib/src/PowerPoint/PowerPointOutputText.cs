/*
 * Carries the four strings of an active-field insertion and sends them to PowerPoint as COI events
 * through Globals.CoiDirector. Inserting runs OutputToPowerPoint, then PostInsertCoiEvent, then
 * PostInsertOrEditCoiEvent; replacing runs ReplaceInPowerPoint, then PostEditCoiEvent, then the
 * same shared method. Each path reads RESULT, TEXTRANGES and GUID from the event right after
 * posting it, so it relies on the handler filling them in before PostCoiEvent returns.
 * GetDisplayError and AdvanceCursorPastSelection work apart from those paths.
 */
using System.Collections.Generic;
using BelreVo.Interop.CoiDirector;
using BelreVo.Interop.CoiEvent;
using Microsoft.Office.Interop.PowerPoint;

namespace BelreVo.TaskPane.Lib.PowerPoint
{
    public class PowerPointOutputText
    {
        /// <summary>
        /// All four values are read when an event is built, not at construction, so later edits to
        /// them are what gets sent.
        /// </summary>
        public string Ticker { get; set; }
        public string Formula { get; set; }
        public string Format { get; set; }
        public string Layout { get; set; }

        public PowerPointOutputText(string ticker, string formula, string format, string layout)
        {
            Ticker = ticker;
            Formula = formula;
            Format = format;
            Layout = layout;
        }

        public void AdvanceCursorPastSelection()
        {
            using (new SidebarFocusSuspender())
            {
                // Only a text selection inside a shape is moved; in any other case, or when the
                // range is empty, nothing happens.
                if (Globals.PowerPointApplication.HasTextSelection && Globals.PowerPointApplication.IsSelectionInShapeRange)
                {
                    var activeTextRange = Globals.PowerPointApplication.SelectedTextRange;
                    if (activeTextRange.Length > 0)
                    {
                        // LastIndexOf returns zero-based positions, while TextRange.Characters
                        // takes a one-based start, so brace2 + 2 is the position just after the
                        // closing brace.
                        int brace1 = activeTextRange.Text.LastIndexOf("{");
                        int brace2 = activeTextRange.Text.LastIndexOf("}");

                        // check if the inserted formula has settings strings and advance cursor past settings
                        if (brace1 > 0 && brace2 > brace1)
                        {
                            // select the last character of the last settings string
                            var characterRange = activeTextRange.Characters(brace2 + 2, 0);
                            // Example: the text "AF{a}b" gives brace1 2 and brace2 4, so
                            // Characters(6, 0) is a zero-length range that puts the caret between
                            // "}" and "b".
                            characterRange?.Select();
                        }
                        else
                        {
                            // select last character of inserted AF
                            var characterRange = activeTextRange.Characters(activeTextRange.Length + 1, 0);
                            // This branch is also taken when the only "{" is at index 0; a start
                            // of Length + 1 puts the caret after the last character, for example
                            // Characters(6, 0) for five characters.
                            characterRange?.Select();
                        }
                    }
                }
            }
        }

        public bool OutputToPowerPoint(bool advanceCursor)
        {
            List<TextRange> textRanges;
            string guid;
            // This overload discards the GUID and the text ranges.
            return OutputToPowerPoint(advanceCursor, out guid, out textRanges);
        }

        public bool OutputToPowerPoint(bool advanceCursor, out string guid, out List<TextRange> textRanges)
        {
            return PostInsertCoiEvent(advanceCursor, out guid, out textRanges);
        }

        private bool PostInsertCoiEvent(bool advanceCursor, out string guid, out List<TextRange> textRanges)
        {
            var coiEvent = new CoiEventImplClass() as ICoiEvent;
            if (coiEvent != null)
            {
                // ADVANCECURSOR is the only property the insert path adds before the shared fields
                // are set.
                coiEvent.SetProperty("ADVANCECURSOR", advanceCursor);

                if (PostInsertOrEditCoiEvent(coiEvent, "AF.PPTInsertAF", out textRanges))
                {
                    // Get the GUID that was assigned and filled in via PostInsertOrEditCoiEvent
                    guid = coiEvent.GetProperty("GUID") as string;

                    return true;
                }
            }


            // A failed event creation and a false RESULT both end here with null outputs.
            guid = null;
            textRanges = null;
            return false;
        }


        /// <summary>
        /// Replaces selection with the given attributes
        /// </summary>
        public bool ReplaceInPowerPoint(string guid)
        {
            List<TextRange> textRanges;
            return ReplaceInPowerPoint(guid, out textRanges);
        }


        public bool ReplaceInPowerPoint(string guid, out List<TextRange> textRanges)
        {

            return PostEditCoiEvent(guid, out textRanges);

        }

        private bool PostEditCoiEvent(string guid, out List<TextRange> textRanges)
        {
            var coiEvent = new CoiEventImplClass() as ICoiEvent;

            // A null or empty GUID returns false without posting anything.
            if (coiEvent != null && !string.IsNullOrEmpty(guid))
            {
                coiEvent.SetProperty("GUID", guid);

                return PostInsertOrEditCoiEvent(coiEvent, "AF.PPTEditAFByGUID", out textRanges);
            }
            textRanges = null;
            return false;
        }


        private bool PostInsertOrEditCoiEvent(ICoiEvent coiEvent, string actionID,
                                                              out List<TextRange> textRanges)
        {

            textRanges = null;
            coiEvent.ActionID = actionID;


            coiEvent.SetProperty("TICKER", Ticker);
            coiEvent.SetProperty("FORMULA", Formula);
            coiEvent.SetProperty("FORMAT", Format);
            coiEvent.SetProperty("LAYOUT", Layout);


            Globals.CoiDirector.PostCoiEvent(coiEvent);
            // RESULT is read straight after posting; TEXTRANGES is expected as an object array
            // only when RESULT is true.
            if ((bool)coiEvent.GetProperty("RESULT"))
            {
                textRanges = ConvertTextRangeObjectArrayToList((object[])coiEvent.GetProperty("TEXTRANGES"));

                return true;
            }
            TPLogger.Debug("RESULT failed; can't get TEXTRANGES");
            return false;
        }

        /// <summary>
        /// Returns the corresponding list of TextRanges
        /// even if the language binding is loose and doesn't
        /// natively support List&lt;TextRange&gt; or List&lt;Shape&gt;
        /// </summary>
        /// <param name="textRangeObjects">An object array containing a collection of TextRange objects</param>
        /// <returns></returns>
        private List<TextRange> ConvertTextRangeObjectArrayToList(object[] textRangeObjects)
        {
            try
            {
                // A null array passes through as null rather than as an empty list.
                if (textRangeObjects == null) return null;

                var textRanges = new List<TextRange>();

                foreach (var textRange in textRangeObjects)
                {
                    // Any element that is not a TextRange throws here, so the whole list is
                    // dropped and null is returned, not a partial list.
                    textRanges.Add((TextRange)textRange);
                }

                return textRanges;
            }
            catch (System.Exception exception)
            {
                TPLogger.Error(exception);
                return null;
            }
        }

        public string GetDisplayError(string guid)
        {
            TPLogger.Debug("GetDisplayError guid: " + guid + ", formula: " + Formula);
         var coiEvent = new CoiEventImplClass() as ICoiEvent;
            if (coiEvent != null)
            {
                coiEvent.ActionID = "AF.PPTGetDisplayErrorByGUID";
                coiEvent.SetProperty("GUID", guid);
                Globals.CoiDirector.PostCoiEvent(coiEvent);

                if ((bool)coiEvent.GetProperty("RESULT"))
                {
                    string displayError = coiEvent.GetProperty("DISPLAY_ERROR") as string;
                    TPLogger.Debug("display error returned: " + displayError);
                    return displayError;
                }
            }
            // Reached when the event cannot be created or RESULT is false; a DISPLAY_ERROR that is
            // not a string also yields null through the as cast above.
            return null;
        }
    }
}
