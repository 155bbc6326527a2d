/*
 * Writes an argument into a shared SourcedString: a Formula-typed argument expands through its
 * nested FqlFormula, and any other type is added as one node.
 */
using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert
{
    public class FqlArgument : ReferenceableArgument
    {
        public SourcedString ToSourcedString(SourcedString ss)
        {
            if (ss == null)
            {
                // A null ss starts a new buffer, which is returned, so a top-level caller can pass
                // null.
                ss = new SourcedString();
            }

            if (Type == ReferenceableArgument.ArgumentType.Formula)
            {
                this.FqlFormula.ToSourcedString(ss);
            }
            else
            {
                ss.AddNode(this);
            }

            return ss;
        }

        /// <summary>
        /// The nested formula, used when the argument is itself a formula
        /// </summary>
        public FqlFormula FqlFormula { get; set; }
    }
}
