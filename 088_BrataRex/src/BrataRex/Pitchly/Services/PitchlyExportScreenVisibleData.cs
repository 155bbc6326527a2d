using System;

namespace BrataRex.Pitchly.Services
{
    /// <summary>
    /// Represents the call from Pitchly when its export screen is shown or hidden.
    /// This class is responsible for constructing itself based on the parameters received from Pitchly.
    /// </summary>
    public class PitchlyExportScreenVisibleData
    {
        /// <summary>
        /// Whether export screen is visible or not. 
        /// </summary>
        public readonly bool ExportScreenIsVisible;

        /// <summary>
        /// Whether the panel should expand/collapse automatically.
        ///
        /// This parameter is optional and represented as a nullable bool.
        /// </summary>
        public readonly bool? AutoExpandCollapsePanel;

        /// <summary>
        /// The main constructor.
        /// </summary>
        /// <param name="args">The JS arguments being passed into this method. <code>ExportScreenIsVisible</code> is required, <code>AutoExpandCollapsePanel</code> is optional.</param>
        /// <exception cref="ArgumentNullException">If <code>args</code> is null.</exception>
        /// <exception cref="ArgumentException">If <code>args</code> is empty, or there is an issue seeing <code>ExportScreenIsVisible</code>.</exception>
        public PitchlyExportScreenVisibleData(Array args)
        {
            if (args == null)
            {
                throw new ArgumentNullException(nameof(args));
            }

            if (args.Length == 0)
            {
                throw new ArgumentException("Received JS promise registry call with no arguments. One boolean argument is expected.");
            }


            // Unlike the export URL, the visibility flag may also arrive as a string such as
            // "true". The null check below rejects anything else.
            var exportScreenVisible = ArgsParserUtils.ParseBoolArg(args.GetValue(0));

            if (exportScreenVisible == null)
            {
                throw new ArgumentException("Received JS promise registry call with a non boolean argument. A boolean argument is expected.");
            }

            ExportScreenIsVisible = (bool)exportScreenVisible;

            // The auto flag is read only when exactly two arguments arrive. With three or more it
            // is ignored and stays null.
            if (args.Length == 2)
            {
                AutoExpandCollapsePanel = ArgsParserUtils.ParseBoolArg(args.GetValue(1));
            }
        }

        /// <summary>
        /// Support for C# 7 deconstruct. Copies values into the external variables.
        /// </summary>
        public void Deconstruct(out bool exportScreenIsVisible, out bool? autoExpandCollapsePanel)
        {
            exportScreenIsVisible = ExportScreenIsVisible;
            autoExpandCollapsePanel = AutoExpandCollapsePanel;
        }
    }
}
