using System;

using BelreVo.TaskPane.Lib;

namespace BelreVo.TaskPane.Panes.Insert.Models
{
    /// <summary>
    /// The abstract FormulaOptionsBase class
    /// </summary>
    public abstract class FormulaOptionsBase : IDisposable
    {
        /// <summary>
        /// Gets or sets the Orientation
        /// </summary>
        /// <value>The Orientation</value>
        public abstract OutputFormula.OrientationType Orientation { get; set; }

        /// <summary>
        /// Gets or sets whether to output dates
        /// </summary>
        public abstract bool ShouldOutputDates { get; set; }

        /// <summary>
        /// Gets or sets whether to output company names
        /// </summary>
        public abstract bool ShouldOutputCompanyNames { get; set; }

        /// <summary>
        /// Gets or sets whether to output item descriptions
        /// </summary>
        public abstract bool ShouldOutputItemDescriptions { get; set; }

        /// <summary>
        /// Gets or sets the n/a setting
        /// </summary>
        public abstract OutputFormula.NaValueType NaType { get; set; }

        /// <summary>
        /// Gets or sets the custom n/a string
        /// </summary>
        public abstract string CustomNaString { get; set; }

        /// <summary>
        /// Gets or sets the text after the formula
        /// </summary>
        public abstract string TextAfterFormula { get; set; }

        /// <summary>
        /// Gets or sets the format string
        /// </summary>
        public abstract string FormatString { get; set; }

        /// <summary>
        /// Gets or sets the current <see cref="FormulaMode"/>
        /// </summary>
        public ModeType FormulaMode
        {
            // Reads through the abstract implementation so each subclass decides where the mode is
            // stored.
            get { return this.FormulaModeImpl; }
            set
            {
                // Raises the event only on a real change, so assigning the current mode again
                // notifies no one.
                if (value != this.FormulaModeImpl)
                {
                    this.FormulaModeImpl = value;
                    // For settings-based options the implementation setter also raises the event,
                    // so a single change can reach handlers more than once.
                    this.OnModeSettingChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Occurs after the Mode setting has changed
        /// </summary>
        public event EventHandler<EventArgs> ModeSettingChanged;

        /// <summary>
        /// Occurs after the List setting has changed
        /// </summary>
        public event EventHandler<EventArgs> ListSettingChanged;

        /// <summary>
        /// Gets or sets the current FormulaMode
        /// </summary>
        protected abstract ModeType FormulaModeImpl { get; set; }

        /// <summary>
        /// Occurs after the Mode setting has changed
        /// </summary>
        /// <param name="sender">The sender</param>
        /// <param name="e">The event args</param>
        protected virtual void OnModeSettingChanged(object sender, EventArgs e)
        {
            // Copies the delegate first so a handler removed on another thread between the check
            // and the call cannot leave a null to invoke.
            var evt = this.ModeSettingChanged;
            evt?.Invoke(sender, e);
        }

        /// <summary>
        /// Occurs after the List setting has changed
        /// </summary>
        /// <param name="sender">The sender</param>
        /// <param name="e">The event args</param>
        protected virtual void OnListSettingChanged(object sender, EventArgs e)
        {
            // Same local copy as the mode event, for the same reason.
            var evt = this.ListSettingChanged;
            evt?.Invoke(sender, e);
        }

        /// <summary>
        /// Performs operations needed to clean up this object
        /// </summary>
        public virtual void Dispose()
        {
        }
    }

    /// <summary>
    /// The SettingsBasedFormulaOptions class
    /// </summary>
    public class SettingsBasedFormulaOptions : FormulaOptionsBase
    {

        /// <summary>
        /// Initializes a new instance of the <see cref="SettingsBasedFormulaOptions"/> class
        /// </summary>
        public SettingsBasedFormulaOptions()
        {
            // Subscribes to shared static settings, which then hold a reference to this instance
            // until Dispose unsubscribes; skipping Dispose keeps it alive and still receiving
            // events.
            SidebarSettings.Mode.SettingChanged += this.OnModeSettingChanged;
            // Changes made elsewhere to the list syntax view setting surface here as
            // ListSettingChanged.
            SidebarSettings.ListSyntaxView.SettingChanged += this.OnListSettingChanged;
        }

        /// <summary>
        /// Gets or sets the Orientation
        /// </summary>
        public override OutputFormula.OrientationType Orientation
        {
            get
            {
                // Orientation is stored as one flag, so any value other than Vertical saves as
                // Horizontal.
                return SidebarSettings.VerticalLayout.Value
                    ? OutputFormula.OrientationType.Vertical
                    : OutputFormula.OrientationType.Horizontal;
            }
            set { SidebarSettings.VerticalLayout.Value = value == OutputFormula.OrientationType.Vertical; }
        }

        /// <summary>
        /// Gets or sets whether to output dates
        /// </summary>
        public override bool ShouldOutputDates
        {
            get { return SidebarSettings.OutputDates.Value; }
            set { SidebarSettings.OutputDates.Value = value; }
        }

        /// <summary>
        /// Gets or sets whether to output company names
        /// </summary>
        public override bool ShouldOutputCompanyNames
        {
            get { return SidebarSettings.OutputCompanyNames.Value; }
            set { SidebarSettings.OutputCompanyNames.Value = value; }
        }

        /// <summary>
        /// Gets or sets whether to output item descriptions
        /// </summary>
        public override bool ShouldOutputItemDescriptions
        {
            get { return SidebarSettings.OutputItemDescriptions.Value; }
            set { SidebarSettings.OutputItemDescriptions.Value = value; }
        }

        /// <summary>
        /// Gets or sets the n/a setting
        /// </summary>
        public override OutputFormula.NaValueType NaType
        {
            // The stored setting uses a different enum, so it is converted on every read and
            // write.
            get { return OutputFormula.ConvertFromSettingsEnumToOutputFormulaEnum(SidebarSettings.DataNA.Value); }
            set { SidebarSettings.DataNA.Value = OutputFormula.ConvertFromOutputFormulaEnumToSettingsEnum(value); }
        }

        /// <summary>
        /// Gets or sets the custom n/a string
        /// </summary>
        public override string CustomNaString
        {
            get { return SidebarSettings.DataNACustomString.Value; }
            set { SidebarSettings.DataNACustomString.Value = value; }
        }

        /// <summary>
        /// Gets or sets the format string
        /// </summary>
        public override string FormatString
        {
            get { return SidebarSettings.FormatString.Value; }
            set { SidebarSettings.FormatString.Value = value; }
        }

        /// <summary>
        /// Gets or sets the current formula mode
        /// </summary>
        protected override ModeType FormulaModeImpl
        {
            // Reads the shared setting, so every settings-based instance sees the same mode.
            get { return SidebarSettings.Mode.Value; }
            set
            {
                // Compares against the stored value to avoid rewriting an unchanged setting.
                if (value != SidebarSettings.Mode.Value)
                {
                    SidebarSettings.Mode.Value = value;
                    // Raised here as well as by the public setter; a change made through
                    // FormulaMode therefore notifies twice.
                    this.OnModeSettingChanged(this, EventArgs.Empty);
                }
            }
        }

        /// <summary>
        /// Gets or sets the text after the formula
        /// </summary>
        public override string TextAfterFormula
        {
            // Settings-based options always report empty text after the formula.
            get { return string.Empty; }
            // Writes are dropped and only logged, so a value set here never reads back.
            set { TPLogger.Debug("TextAfterFormula cannot be set on settings based options"); }
        }

        /// <summary>
        /// Performs operations needed to clean up this object
        /// </summary>
        public override void Dispose()
        {
            // Must mirror the constructor's subscriptions exactly, otherwise the static settings
            // keep this instance alive.
            SidebarSettings.Mode.SettingChanged -= this.OnModeSettingChanged;
            SidebarSettings.ListSyntaxView.SettingChanged -= this.OnListSettingChanged;

            base.Dispose();
        }
    }

    /// <summary>
    /// The FormulaOptionsModel class
    /// </summary>
    public class FormulaOptionsModel : FormulaOptionsBase
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="FormulaOptionsModel"/> class
        /// </summary>
        public FormulaOptionsModel()
        {
            // Only the format string gets a default; the other in-memory options start at their
            // type defaults (null strings, false, first enum value).
            FormatString = "General";
        }

        /// <summary>
        /// Gets or sets the Orientation
        /// </summary>
        public override OutputFormula.OrientationType Orientation { get; set; }

        /// <summary>
        /// Gets or sets the current formula mode
        /// </summary>
        protected override ModeType FormulaModeImpl { get; set; }

        /// <summary>
        /// Gets or sets whether to output dates
        /// </summary>
        public override bool ShouldOutputDates { get; set; }

        /// <summary>
        /// Gets or sets whether to output company names
        /// </summary>
        public override bool ShouldOutputCompanyNames { get; set; }

        /// <summary>
        /// Gets or sets whether to output item descriptions
        /// </summary>
        public override bool ShouldOutputItemDescriptions { get; set; }

        /// <summary>
        /// Gets or sets the n/a setting
        /// </summary>
        public override OutputFormula.NaValueType NaType { get; set; }

        /// <summary>
        /// Gets or sets the custom n/a string
        /// </summary>
        public override string CustomNaString { get; set; }

        /// <summary>
        /// Gets or sets the text after the formula
        /// </summary>
        public override string TextAfterFormula { get; set; }

        /// <summary>
        /// Gets or sets the format string
        /// </summary>
        public override string FormatString { get; set; }
    }
}
