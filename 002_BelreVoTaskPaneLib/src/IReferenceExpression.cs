using System;

namespace BelreVo.TaskPane.Lib
{
    /// <summary>
    /// Represents an expression, which may contain a reference to an object.
    /// </summary>
    public interface IReferenceExpression : ICloneable
    {
        /// <summary>
        /// ICloneable.Clone returns object, so callers cast the clone back to IReferenceExpression.
        /// </summary>
        void SetExpression(string s);

        /// <summary>
        /// IsReference and ReferenceValue describe the expression as currently set, so they follow
        /// SetExpression.
        /// </summary>
        bool IsReference { get; }

        string ReferenceValue { get; }

        string EscapedExpression { get; }

        string Expression { get; }

        string ReferencePart { get; }

        string ReferenceOutput { get; }

        string Display { get; }

        string ToolTip { get; }

        string Key { get; }

        bool IsValid { get; }

        void ToggleForm();

        bool IsPotentialExpressionValid(string expression);

        /// <summary>
        /// Whether or not reference is also valid if referenced pulling from other documents filtered by the docRestriction
        /// </summary>
        bool IsReferenceValidCrossDocuments { get; }
    }
}
