using System.Windows;

namespace BelreVo.SDM.WPF.Controls.General
{
    // Toolbar control for search box
    public class SearchOptionsControl : System.Windows.Controls.Control
    {
        /// <summary>
        /// Search option flags; all default to false and are only read and written through
        /// bindings.
        /// </summary>
        public static readonly DependencyProperty IsActiveProperty = DependencyProperty.Register(
            "IsActive", typeof (bool), typeof (SearchOptionsControl), new PropertyMetadata(default(bool)));

        /// <summary>
        /// False means partial-word matches are allowed.
        /// </summary>
        public static readonly DependencyProperty ShouldSearchWholeWordProperty = DependencyProperty.Register(
            "ShouldSearchWholeWord", typeof (bool), typeof (SearchOptionsControl), new PropertyMetadata(default(bool)));

        /// <summary>
        /// False means matching ignores case.
        /// </summary>
        public static readonly DependencyProperty ShouldMatchCaseProperty = DependencyProperty.Register(
            "ShouldMatchCase", typeof (bool), typeof (SearchOptionsControl), new PropertyMetadata(default(bool)));

        /// <summary>
        /// Gets or sets a value indicating whether global option is enabled.
        /// </summary>
        public bool IsActive
        {
            get { return (bool) GetValue(IsActiveProperty); }
            set { SetValue(IsActiveProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the search
        /// is supposed to match the case while searching.
        /// </summary>
        public bool ShouldMatchCase
        {
            get { return (bool) GetValue(ShouldMatchCaseProperty); }
            set { SetValue(ShouldMatchCaseProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the search
        /// should match for only words or partial word.
        /// </summary>
        public bool ShouldSearchWholeWord
        {
            get { return (bool) GetValue(ShouldSearchWholeWordProperty); }
            set { SetValue(ShouldSearchWholeWordProperty, value); }
        }
    }
}
