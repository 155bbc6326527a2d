namespace BelreVo.TaskPane.Panes.Insert.Controls
{
    using System.Windows.Controls;

    /// <summary>
    /// Custom tri-state implementation of a CheckBox, to allow us to loop
    /// over all available belrevo datasource versions.
    /// </summary>
    public class SourceCheckBox : CheckBox
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="SourceCheckBox"/> class.
        /// </summary>
        public SourceCheckBox() => this.IsThreeState = true;

        /// <summary>
        /// Handles the Toggle action.
        /// </summary>
        protected override void OnToggle() => this.ToggleSource();

        /// <summary>
        /// Toggles the CheckBox to the next available datasource version.
        /// </summary>
        public void ToggleSource() => this.IsChecked = (!this.IsChecked) ?? false;
    }
}
