/*
 * Supplies the current DateTime through an interface instead of a static property.
 */
using System;

namespace BelreVo.Office.Productivity.Core.Interfaces;

public interface IDateTimeProvider
{
    DateTime Now { get; }
}
