using System;

namespace BrataRex.Pitchly.Services
{
    /// <summary>
    /// Represents the first call from Pitchly when the user clicked on export plus additional optional arguments from pitchly.
    /// This class is responsible for constructing itself based on the parameters received from Pitchly.
    /// This class should also expose methods/enums to help parse the current arguments.
    /// </summary>
    public class PitchlyExportData
    {

        /// <summary>
        /// The Pptx Url that the web-app passes us. Required.
        /// </summary>
        public readonly string PptxUrl;

        /// <summary>
        /// Whether the user wants to group (or ungroup) the inserted slides or not.
        ///
        /// This parameter is optional and represented as a nullable bool.
        /// A <code>null</code> value represents <code>true</code>, so defaulting to a null
        /// value is equivalent to defaulting to true.
        /// </summary>
        public readonly bool? ShouldGroupElements;

        /// <summary>
        /// Whether the user wants to delete selected placeholder after inserting slides.
        ///
        /// This is only relevant if there is a selected placeholder.
        /// This parameter is optional and represented as a nullable bool.
        /// A <code>null</code> or missing value represents false.
        /// </summary>
        public readonly bool? ShouldDeletePlaceholder;

        /// <summary>
        /// The main constructor.
        /// </summary>
        /// <param name="args">The JS arguments being passed into this method. <code>PptxUrl</code> is required, the rest is optional.</param>
        /// <exception cref="ArgumentNullException">If <code>args</code> is null.</exception>
        /// <exception cref="ArgumentException">If <code>args</code> is empty, or there is an issue seeing <code>PptxUrl</code>.</exception>
        public PitchlyExportData(Array args)
        {
            if(args == null)
            {
                throw new ArgumentNullException(nameof(args));
            }

            if (args.Length == 0)
            {
                throw new ArgumentException("Received JS promise registry call with no arguments. One string argument is required.");
            }

            // A null first element also fails this type test and is rejected like any other
            // non-string.
            if(!(args.GetValue(0) is string parsedPptx))
            {
                throw new ArgumentException("Received JS promise registry call with a non string argument. A string argument is expected.");
            }

            PptxUrl = parsedPptx;

            // Extra arguments are optional and read by position, so the placeholder flag at index
            // 2 can only be sent together with a group flag at index 1.
            if(args.Length >= 2)
            {
                // An unparsable value is stored as null rather than thrown, so it falls back to
                // the caller's default.
                ShouldGroupElements = ArgsParserUtils.ParseBoolArg(args.GetValue(1));
            }

            if (args.Length >= 3)
            {
                ShouldDeletePlaceholder = ArgsParserUtils.ParseBoolArg(args.GetValue(2));
            }
        }

        /// <summary>
        /// Support for C# 7 deconstruct. Copies values into the external variables.
        /// </summary>
        public void Deconstruct(out string pptxUrl, out bool? shouldGroupElements, out bool? shouldDeletePlaceholder)
        {
            pptxUrl = PptxUrl;
            shouldGroupElements = ShouldGroupElements;
            shouldDeletePlaceholder = ShouldDeletePlaceholder;
        }
    }
}
