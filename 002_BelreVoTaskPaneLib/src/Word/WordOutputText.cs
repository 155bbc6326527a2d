/*
 * Carries a ticker, formula and format, and sends them as a CoiEvent through Globals.CoiDirector.
 * With no GUID the event inserts new output into Word; with a GUID it edits existing output. Each
 * call returns the event's RESULT property, or false when the event cannot be built or anything
 * fails.
 */
using System;

namespace BelreVo.TaskPane.Lib.Word
{
    public class WordOutputText
    {
        #region Properties

        public string Ticker { get; set; }

        public string Formula { get; set; }

        public string Format { get; set; }

        #endregion

        #region Constructor

        public WordOutputText(string ticker, string formula, string format)
        {
            Ticker = ticker;
            Formula = formula;
            Format = format;
        }

        #endregion

        #region Launch Output Functions

        private bool PostCoiEvent(string actionID, string guid = "")
        {
            try
            {
                // Post the ICoiEvent and set the values so we know what function we want to run
                var coiEvent = new Interop.CoiEvent.CoiEventImplClass() as Interop.CoiDirector.ICoiEvent;

                if (coiEvent != null)
                {

                    // Only ReplaceInWord passes a GUID, so an insert carries no GUID property.
                    if (!string.IsNullOrEmpty(guid))
                        coiEvent.SetProperty("GUID", guid);

                    coiEvent.ActionID = actionID;
                    coiEvent.SetProperty("TICKER", Ticker);
                    coiEvent.SetProperty("FORMULA", Formula);
                    coiEvent.SetProperty("FORMAT", Format);

                    // The result is read from the same event object right after posting. A missing
                    // or non-bool RESULT makes the cast throw, and the catch turns that into
                    // false.
                    Globals.CoiDirector.PostCoiEvent(coiEvent);

                    // There is supposed to be a RESULT when this is done
                    return (bool) coiEvent.GetProperty(("RESULT"));
                }

                return false;
            }
            catch (Exception e)
            {
                TPLogger.Error(e);
                return false;
            }
        }

        public bool OutputToWord()
        {
            return PostCoiEvent("AF.WordInsertAF");
        }

        public bool ReplaceInWord(string guid)
        {
            return PostCoiEvent("AF.WordEditAF", guid);
        }

        #endregion
    }
}
