/*
 * Pairs a label, which may be empty but not null, with a non-empty formula, both fixed at
 * construction, and carries a mutable attribute dictionary that starts empty.
 */
using System.Collections.Generic;
using System.Diagnostics.Contracts;

namespace BelreVo.Platform.Application.ICS.Model.SYVAREL.SyvarelContent
{
    public class DataContent
    {
        #region Constructors

        public DataContent(string label, string formula)
        {
            Contract.Requires(label != null);
            Contract.Requires(!string.IsNullOrEmpty(formula));

            Label = label;
            Formula = formula;
            Attributes = new Dictionary<string, string>();
        }

        #endregion

        #region Variables

        public readonly string Label;
        public readonly string Formula;

        public Dictionary<string, string> Attributes;

        #endregion
    }
}
