using BelreVo.TaskPane.FuelService.Services;
using BelreVo.TaskPane.Panes.Insert.ViewModels;

namespace BelreVo.TaskPane.Panes.Insert
{
    /// <summary>
    /// represents the data downloading formula mode.
    /// </summary>
    public class DataDownloadingMode : SimpleMode
    {
        /// <summary>
        /// represents whether real time codes are supported.
        /// </summary>
        private readonly bool _allowRealTimeCodes;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataDownloadingMode"/> class.
        /// </summary>
        /// <param name="allowRealTimeCodes">if true, real time code extensions is enabled.</param>
        public DataDownloadingMode(bool allowRealTimeCodes)
        {
            _allowRealTimeCodes = allowRealTimeCodes;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DataDownloadingMode"/> class.
        /// </summary>
        public DataDownloadingMode()
        {
        }

        /// <inheritdoc/>
        public override string ShortName
        {
            // The short name matches the prefix put in front of each formula.
            get { return @"^="; }
        }

        /// <inheritdoc/>
        public override string LongName
        {
            get { return "FQL"; }
        }

        /// <inheritdoc/>
        public override string UsageName
        {
            get { return "DataDownloading"; }
        }

        /// <inheritdoc/>
        protected override string GetPrefix()
        {
            return @"^=";
        }

        /// <inheritdoc/>
        protected override string GetSuffix(OptionsViewModel options)
        {
            // Default and Custom add nothing, so a custom NA string never reaches this form.
            var suffix = string.Empty;
            switch (options.NaType)
            {
                case OutputFormula.NaValueType.Blank:
                    suffix += " B";
                    break;

                case OutputFormula.NaValueType.Nothing:
                    suffix += " N";
                    break;

                case OutputFormula.NaValueType.Zero:
                    suffix += " Z";
                    break;

                case OutputFormula.NaValueType.Default:
                    break;

                case OutputFormula.NaValueType.Custom:
                    break;
            }

            if (options.HorizontalLayout)
            {
                // The layout letter comes after the NA letter, e.g. Zero with horizontal layout
                // gives " Z R".
                suffix += " R";
            }

            return suffix;
        }

        /// <inheritdoc />
        public override FormulaListServiceArgs.InsertModeEnum FormulaListMode
        {
            get { return FormulaListServiceArgs.InsertModeEnum.FqlPublic; }
        }

        /// <inheritdoc />
        public override SourceTypes SourceType
        {
            get { return SourceTypes.Fql; }
        }

        /// <inheritdoc />
        public override bool AllowRealTimeCodes
        {
            get { return _allowRealTimeCodes; }
        }
    }
}
