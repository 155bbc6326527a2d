/*
 * User control that shows the selected demo. It defines five attached string properties (Author,
 * Source, RelevantFiles, RequiredVersion, Description), each defaulting to "Unknown", which demo
 * pages can set on themselves for the explanatory panel. When its Content is set to a Demo that
 * has no page, it shows one static error view instead, filled with that demo's LoadErrorText.
 */
using System.Windows;
using System.Windows.Controls;
using HDA.Demos;

namespace HDA
{
    public partial class DemoViewer : UserControl
    {
        #region Explanatory panel dependency properties

        /// <summary>
        /// RegisterAttached lets these values be set on any DependencyObject, for example on a demo
        /// page in its own XAML. Reading a value that was never set returns "Unknown".
        /// </summary>
        public static DependencyProperty AuthorProperty = DependencyProperty.RegisterAttached(
            "Author",
            typeof (string),
            typeof (DemoViewer),
            new FrameworkPropertyMetadata("Unknown")
            );

        public static DependencyProperty SourceProperty = DependencyProperty.RegisterAttached(
            "Source",
            typeof (string),
            typeof (DemoViewer),
            new FrameworkPropertyMetadata("Unknown")
            );

        public static DependencyProperty RelevantFilesProperty = DependencyProperty.RegisterAttached(
            "RelevantFiles",
            typeof (string),
            typeof (DemoViewer),
            new FrameworkPropertyMetadata("Unknown")
            );

        public static DependencyProperty RequiredVersionProperty = DependencyProperty.RegisterAttached(
            "RequiredVersion",
            typeof (string),
            typeof (DemoViewer),
            new FrameworkPropertyMetadata("Unknown")
            );

        public static DependencyProperty DescriptionProperty = DependencyProperty.RegisterAttached(
            "Description",
            typeof (string),
            typeof (DemoViewer),
            new FrameworkPropertyMetadata("Unknown")
            );

        public DemoViewer()
        {
            InitializeComponent();
        }
        #endregion

        // This is the content of the window when the demo
        // happens to be in an erroneous state and is unable to load.
        private static readonly DemoLoadError sErrorContent = new DemoLoadError();

        // Because we have no property for content error text, but the one contained within
        // the demo, we substitute it here.
        protected override void OnContentChanged(object oldContent, object newContent)
        {
            // Content may be any object. Only Demo instances are inspected here, and other content
            // passes straight to the base handler.
            var demo = newContent as Demo;

            // A Demo whose Content is null has no page to display.
            if (demo != null && demo.Content == null)
            {
                // The error view is a single static instance. Its text is overwritten on every
                // failed demo, so it always shows the most recent demo's message.
                sErrorContent.ErrorText = demo.LoadErrorText;
                // Setting Content here re-enters this method with the error view. That view is not
                // a Demo, so the nested call goes straight to the base handler and the recursion
                // stops after one level.
                Content = sErrorContent;
            }

            base.OnContentChanged(oldContent, newContent);
        }

        /// <summary>
        /// Each Set/Get pair is the accessor pattern XAML needs to write these as DemoViewer.Author
        /// and so on. Each Get casts the stored value back to string.
        /// </summary>
        public static void SetAuthor(DependencyObject obj, string author)
        {
            obj.SetValue(AuthorProperty, author);
        }

        public static string GetAuthor(DependencyObject obj)
        {
            return (string)obj.GetValue(AuthorProperty);
        }

        public static void SetSource(DependencyObject obj, string source)
        {
            obj.SetValue(SourceProperty, source);
        }

        public static string GetSource(DependencyObject obj)
        {
            return (string)obj.GetValue(SourceProperty);
        }

        public static void SetRelevantFiles(DependencyObject obj, string relevantFiles)
        {
            obj.SetValue(RelevantFilesProperty, relevantFiles);
        }

        public static string GetRelevantFiles(DependencyObject obj)
        {
            return (string)obj.GetValue(RelevantFilesProperty);
        }

        public static void SetRequiredVersion(DependencyObject obj, string requiredVersion)
        {
            obj.SetValue(RequiredVersionProperty, requiredVersion);
        }

        public static string GetRequiredVersion(DependencyObject obj)
        {
            return (string)obj.GetValue(RequiredVersionProperty);
        }


        public static void SetDescription(DependencyObject obj, string description)
        {
            obj.SetValue(DescriptionProperty, description);
        }

        public static string GetDescription(DependencyObject obj)
        {
            return (string)obj.GetValue(DescriptionProperty);
        }
    }
}
