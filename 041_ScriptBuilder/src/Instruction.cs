/*
 * Represents one ticker and component pair the user can tick for scripting. IsChecked calls
 * CheckHandler with the pair's Guids only when its value actually changes. SetStatusString turns a
 * validity result into status text, sets CanScript and unchecks invalid instructions, which also
 * notifies the handler. UnderlyingGuids pairs the component and ticker Guids, and the
 * "comp|ticker" text from its ToString is what its single-string constructor parses back.
 */
using System;
using System.Linq;

namespace ScriptBuilder
{
    public class Instruction
    {
        private bool _isChecked = false;

        public UnderlyingGuids Guids { get; set; }
        public string TickerSymbol { get; set; }
        public string Component { get; set; }
        public string CompGuid { get; set; }
        public bool RequiresDocument { get; set; }

        public delegate void CheckedStatusChanged(UnderlyingGuids guids, bool status);

        public CheckedStatusChanged CheckHandler;

        public bool IsChecked
        {
            get
            {
                return _isChecked;
            }

            set
            {
                if (value != _isChecked)
                {
                    _isChecked = value;

                    if (CheckHandler != null)
                    {
                        CheckHandler(this.Guids, value);
                    }                        
                }
            }
        }

        public bool CanScript { get; set; }

        public bool Dirty { get; set; }

        public string StatusString { get; set; }

        public void SetStatusString(bool valid, string docNameorReasonInvalid = "")
        {
            if (!valid)
            {
                this.StatusString = "This instruction will not be scripted because:";
                if(!string.IsNullOrEmpty(docNameorReasonInvalid))
                {
                    // Each period-ended sentence becomes a bullet: "No document. Bad type." splits
                    // into "No document", " Bad type" and an empty tail, which is dropped, giving
                    // two lines, the second keeping its leading space.
                    this.StatusString = docNameorReasonInvalid.Split('.').Where(s => !string.IsNullOrEmpty(s)).Aggregate(this.StatusString, (current, reason) => $"{current}\n - {reason}.");
                }               
                CanScript = false;
                // Unchecking fires CheckHandler only if the instruction was checked.
                IsChecked = false;
            }
            else
            {
                this.StatusString = "This instruction will be scripted";
                if(!string.IsNullOrEmpty(docNameorReasonInvalid))
                {
                    // Here the parameter is a document name: "Report" gives "This instruction will
                    // be scripted with document Report."
                    this.StatusString = $"{this.StatusString} with document {docNameorReasonInvalid}.";
                }                  
                CanScript = true;
            }
        }

        public class UnderlyingGuids : IEquatable<UnderlyingGuids>
        {
            public Guid compGuid { get; private set; }
            public Guid tickerGuid { get; private set; }
            public bool Equals(UnderlyingGuids other) => this.compGuid == other.compGuid && this.tickerGuid == other.tickerGuid;
            public override string ToString() => $"{compGuid.ToString()}|{tickerGuid.ToString()}";

            /// <summary>
            /// Splits at the first '|': the text must contain one, or Substring gets length -1 and
            /// throws, and each side must parse as a Guid.
            /// </summary>
            public UnderlyingGuids(string p_sConcatenatedGuids)
            {
                this.compGuid = new Guid(p_sConcatenatedGuids.Substring(0, p_sConcatenatedGuids.IndexOf('|')));
                this.tickerGuid = new Guid(p_sConcatenatedGuids.Substring(p_sConcatenatedGuids.IndexOf('|') + 1));
            }

            public UnderlyingGuids(Guid pCompGuid, Guid pTickGuid)
            {
                this.compGuid = pCompGuid;
                this.tickerGuid = pTickGuid;
            }

            public UnderlyingGuids(string pCompGuid, string pTickGuid)
            {
                this.compGuid = Guid.Parse(pCompGuid);
                this.tickerGuid = Guid.Parse(pTickGuid);
            }
        }
    }
}
