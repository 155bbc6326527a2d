/*
 * A command text box for editing an address. It offers a bindable site title and a fetching flag
 * for its template, and for this type it also runs its command by default when it loses focus.
 */
using System;
using System.Windows;

namespace BelreVo.SDM.WPF.Controls.General
{
    public class UrlEditingTextBox : EnterToExecuteCommandTextBox
    {
        public static readonly DependencyProperty SiteTitleProperty = DependencyProperty.Register(
            "SiteTitle", typeof (String), typeof (UrlEditingTextBox), new PropertyMetadata(default(String)));

        /// <summary>
        /// Defaults to false; nothing here sets it, so it shows only what is bound or assigned from
        /// outside.
        /// </summary>
        public static readonly DependencyProperty IsFetchingDataProperty = DependencyProperty.Register(
            "IsFetchingData", typeof (bool), typeof (UrlEditingTextBox), new PropertyMetadata(false));

        public string SiteTitle
        {
            get { return GetValue(SiteTitleProperty) as string; }
            set { SetValue(SiteTitleProperty, value); }
        }

        public bool IsFetchingData
        {
            get { return (bool) GetValue(IsFetchingDataProperty); }
            set { SetValue(IsFetchingDataProperty, value); }
        }

        static UrlEditingTextBox()
        {
            // Overrides the inherited property's default for this type alone, so other subclasses
            // keep their own default; a value set on an instance still takes precedence.
            ShouldExecuteCommandWhenLostFocusProperty.OverrideMetadata(typeof(UrlEditingTextBox),
                new PropertyMetadata(true));
        }

        public UrlEditingTextBox()
        {
        }
    }
}
