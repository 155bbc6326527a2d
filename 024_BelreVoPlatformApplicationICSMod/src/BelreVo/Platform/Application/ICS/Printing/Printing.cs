using System;

namespace BelreVo.Platform.Application.ICS.Printing
{
    /// <summary>
    /// Delegate for when printing is complete.
    /// </summary>
    /// <param name="sender">Reference to the instance raising an event</param>
    /// <param name="e">Event arguments</param>
    public delegate void PrintCompletedHandler(object sender, PrintCompletedEventArgs e);

    /// <summary>
    /// Delegate for print progress change.
    /// </summary>
    /// <param name="sender">reference to the instance raising an event</param>
    /// <param name="e">Event arguments<see cref="PrintProgressChangedEventArgs"/></param>
    public delegate void PrintProgressChangedHandler(object sender, PrintProgressChangedEventArgs e);
}
