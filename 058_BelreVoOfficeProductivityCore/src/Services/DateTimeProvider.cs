/*
 * Returns the current local time, read fresh on each access of Now.
 */
using System;
using BelreVo.Office.Productivity.Core.Interfaces;

namespace BelreVo.Office.Productivity.Core.Services
{
    public class DateTimeProvider : IDateTimeProvider
    {
        public DateTime Now => DateTime.Now;
    }
}
