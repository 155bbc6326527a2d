/*
 * A command text box used for search. It takes focus each time it becomes visible and keeps its
 * text unselected when it gains focus. After Enter runs its command, it selects all of its text.
 * It also offers a bindable IsSearchActive flag.
 */
using System.Windows;
using System.Windows.Threading;
using SDMUtilities.Utilities;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class SearchTextBox : EnterToExecuteCommandTextBox
    {
        public static readonly DependencyProperty IsSearchActiveProperty = DependencyProperty.Register(
            "IsSearchActive", typeof (bool), typeof (SearchTextBox), new PropertyMetadata(false));

        public bool IsSearchActive
        {
            get { return (bool) GetValue(IsSearchActiveProperty); }
            set { SetValue(IsSearchActiveProperty, value); }
        }

        /// <summary>
        /// Turns off the inherited select-on-focus, so focusing the box keeps the caret rather than
        /// highlighting the query.
        /// </summary>
        public override bool ShouldSelectAllWhenGotFocus
        {
            get { return false; }
        }

        public SearchTextBox()
        {
            IsVisibleChanged += OnIsVisibleChanged;
        }

        private void OnIsVisibleChanged(object sender, DependencyPropertyChangedEventArgs dependencyPropertyChangedEventArgs)
        {
            // Checks the box's own Visibility rather than the event's new value. Focus is queued
            // at Background priority so that layout finishes first and the newly shown box can
            // accept focus.
            if (Visibility == Visibility.Visible)
            {
                AppEnvironment.BeginInvokeOnMainDispatcher(() =>
                {
                    Focus();
                }, DispatcherPriority.Background);
            }
        }

        protected override void ExecuteEnterCommand()
        {
            base.ExecuteEnterCommand();
            // Selecting everything after the command runs lets the next typed query replace the
            // previous one.
            SelectAll();
        }
    }
}
