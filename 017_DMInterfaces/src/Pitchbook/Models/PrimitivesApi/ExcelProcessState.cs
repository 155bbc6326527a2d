using System.Linq;

namespace DMInterfaces.Pitchbook.Models.PrimitivesApi
{
    /// <summary>
    /// Represents the availability of the Excel process.
    /// </summary>
    public class ExcelProcessState
    {
        /// <summary>
        /// The integer value returned from Excel 'READ' primitive function. 
        /// This value is to be interpreted by the macro function.
        /// </summary>
        public ExcelAvailability Availability { get; set; }

        /// <summary>
        /// Represents the state of the Excel process.
        /// </summary>
        /// <param name="availability">Excel process current availability.</param>
        public ExcelProcessState(ExcelAvailability availability)
        { 
            // Stored without range checks, so any cast integer, not only the two named values, can
            // appear here.
            Availability = availability;
        }
    }
}
