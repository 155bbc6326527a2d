/*
 * Exception that carries a required error code next to its message; every constructor ends in the
 * three-argument one, and the forms given no message build one from the code, e.g. code X gives
 * the fixed sentence, a newline, then "Error code: X".
 */
using System;

namespace BelreVo.OfficeExtractor.PowerPoint.Core;

public class OfficeExtractorPowerPointException : Exception
{
    public string ErrorCode { get; }

    public OfficeExtractorPowerPointException(string errorCode)
        : this(errorCode, CreateDefaultMessage(errorCode))
    {
    }

    public OfficeExtractorPowerPointException(string errorCode, string message)
        : this(errorCode, message, null)
    {
    }

    public OfficeExtractorPowerPointException(string errorCode, Exception innerException)
        : this(errorCode, CreateDefaultMessage(errorCode), innerException)
    {
    }

    public OfficeExtractorPowerPointException(string errorCode, string message, Exception innerException) 
        : base(message, innerException)
    {
        // A null code is rejected only here, after any default message has already been built from
        // it.
        ErrorCode = errorCode ?? throw new ArgumentNullException(nameof(errorCode));
    }

    private static string CreateDefaultMessage(string errorCode)
    {
        return $"There was an error while extracting the PowerPoint presentation.\n" +
               $"Error code: {errorCode}";
    }
}
