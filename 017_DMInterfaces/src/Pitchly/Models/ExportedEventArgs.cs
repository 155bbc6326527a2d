/*
 * Holds a settable flag telling export handlers whether exporting succeeded.
 */
namespace DMInterfaces.Pitchly.Models
{
    public class ExportedEventArgs
    {
        public bool ExportSucceeded { get; set; }
    }
}
