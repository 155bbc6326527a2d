using System;
using System.Collections.Generic;
using BelreVo.Utilities.Atlas;
using BelreVo.Utilities.Office;
using BelreVo.Utilities.Office.ReferenceManagerWrapper;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Represents a breakdown of a formula with reference tokens replaced with their respective text values
    /// Right now, this thing assumes that one is using the sidebar formula '<$ranges$>'
    /// </summary>
    public class ApwReferenceFormulaBreakdown : ReferenceFormulaBreakdownBase
    {
        /// <summary>
        /// ReferenceOpen specific to APW
        /// </summary>
        public override string ReferenceOpen
        {
            get { return "<$"; }
        }
        
        /// <summary>
        /// ReferenceClose specific to APW
        /// </summary>
        public override string ReferenceClose
        {
            get { return "$>"; }
        }

        public override bool IsInvalidReferenceValueSetToReferenceName
        {
            get { return false; }
        }

        /// <summary>
        /// The reference manager may query OfficeAppInfo (to determine if reference directories should be
        /// assigned based upon the office app), and such a query must be done on the VSTO main thread.
        /// </summary>
        public string SafeGetReferenceValue(string name)
        {
            // Blank names come back unchanged without querying the manager.
            if (string.IsNullOrWhiteSpace(name))
            {
                return name;
            }
            // On an STA thread the lookup runs directly. Otherwise it is marshalled through
            // MainThread.Send, and the result comes back through arg. An exception there is logged
            // and leaves the result null.
            if (OfficeApplication.IsThreadSta)
            {
                return _referenceManagerWrapper.Singleton.GetReferenceValue(name);
            }
            var arg = new EvaluateArg { input = name };
            MainThread.Send(o =>
                    {
                        try
                        {
                            var evaluateArg = o as EvaluateArg;
                            if (evaluateArg == null)
                            {
                                return;
                            }
                            evaluateArg.result = _referenceManagerWrapper.Singleton.GetReferenceValue(evaluateArg.input);
                        }
                        catch (Exception exception)
                        {
                            TPLogger.Error("Error evaluating expression " + name, exception);
                        }
                    }, arg);
            return arg.result;
        }

        private readonly IReferenceManagerWrapper _referenceManagerWrapper = ReferenceManager.GetSingleton();

        private class EvaluateArg
        {
            public string input;
            public string result;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ApwReferenceFormulaBreakdown" /> class.
        /// </summary>
        /// <param name="formula">The formula.</param>
        public ApwReferenceFormulaBreakdown(string formula)
        {
            ReferenceTokens = new List<ReferenceToken>();

            //replace escaped references
            int substringStart = -1, substringEnd = -1, index = 0;

            while (true)
            {
                // Both markers are searched from the current index. If either is missing, or the
                // close comes before the open, the remainder is added as text and the loop ends.
                substringStart = formula.IndexOf(ReferenceOpen, index);
                substringEnd = formula.IndexOf(ReferenceClose, index);

                if (substringStart == -1 || substringEnd == -1 || substringStart > substringEnd)
                {
                    //append the rest of the formula
                    ReferenceTokens.Add(ReferenceToken.NewTextToken(formula.Substring(index, formula.Length - index)));
                    break;
                }
                ReferenceTokens.Add(ReferenceToken.NewTextToken(formula.Substring(index, substringStart - index)));
                // The +2 skips the two-character "<$". For example, "a<$x$>b" yields text "a",
                // reference "x", then text "b".
                var refName = formula.Substring(substringStart + 2, substringEnd - substringStart - 2);
                var refValue = SafeGetReferenceValue(refName);
                ReferenceTokens.Add(ReferenceToken.NewReferenceToken(refName, refValue));
                index = substringEnd + 2;
            }
        }

    }
}
