/*
 * Attribute that stores a single OperationPriority value, set once by its constructor and exposed
 * read-only through Priority.
 */
using System;
using BelreVo.Utilities.Office.Finster.Types;

namespace BelreVo.Utilities.Office.Finster.Attributes
{
    internal class OperationPriorityAttribute : Attribute
    {
        public OperationPriority Priority { get; }

        public OperationPriorityAttribute(OperationPriority priority)
        {
            Priority = priority;
        }
    }
}
