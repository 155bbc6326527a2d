namespace BelreVo.OfficeExtractor.PowerPoint.Core.Schema.Enums
{
    /// <summary>
    /// The format of a date/time value such as 12/26/1999.
    /// </summary>
    public enum DateTimeFormat
    {
        /// <summary>Unknown.</summary>
        Unknown,
        
        /// <summary>Mixed date/time format.</summary>
        DateTimeFormatMixed,

        /// <summary>Month/Day/Year like 12/26/1999.</summary>
        DateTimeMdyy,

        /// <summary>Month/Day/Year (long) like Sunday, December 26, 1999.</summary>
        DateTimeddddMMMMddyyyy,

        /// <summary>Day/Month/Year (long) like 26 December, 1999.</summary>
        DateTimedMMMMyyyy,

        /// <summary>Month/Day/Year (long) like December 26, 1999.</summary>
        DateTimeMMMMdyyyy,

        /// <summary>Day/Month/Year abbreviated like 26-Dec-99.</summary>
        DateTimedMMMyy,

        /// <summary>Month/Year (long) like December 1999.</summary>
        DateTimeMMMMyy,

        /// <summary>Month/Year abbreviated like Dec-99.</summary>
        DateTimeMMyy,

        /// <summary>Month/Day/Year Hour:Minute like 12/26/99 15:36.</summary>
        DateTimeMMddyyHmm,

        /// <summary>Month/Day/Year Hour:Minute AM/PM like 12/26/99 3:36 PM.</summary>
        DateTimeMMddyyhmmAMPM,

        /// <summary>Hour:Minute (24-hour clock) like 15:36.</summary>
        DateTimeHmm,

        /// <summary>Hour:Minute:Second (24-hour clock) like 15:36:32.</summary>
        DateTimeHmmss,

        /// <summary>Hour:Minute AM/PM (12-hour clock) like 3:36 PM.</summary>
        DateTimehmmAMPM,

        /// <summary>Hour:Minute:Second AM/PM (12-hour clock) like 3:36:32 PM.</summary>
        DateTimehmmssAMPM,

        /// <summary>Applies if “figure it out” placeholder text is used in PowerPoint.</summary>
        DateTimeFigureOut
    }

}
