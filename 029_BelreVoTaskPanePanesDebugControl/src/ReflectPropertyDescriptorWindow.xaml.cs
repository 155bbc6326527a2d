using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;

namespace BelreVo.TaskPane.Panes.Debug.Controls
{
    /// <summary>
    /// This class is a debug class to leak information on some very important
    /// properties for assessing the number of property descriptors that are available for
    /// the objects that we use.
    /// </summary>
    public partial class ReflectPropertyDescriptorWindow : Window
    {
        /// <summary>
        /// This property is for binding the
        /// property display information on the XAML into the window.
        /// </summary>
        public static readonly DependencyProperty ReflectPropertiesProperty =
                              DependencyProperty.Register("ReflectProperties",
                                                          typeof(ReadOnlyCollection<ReflectPropertyDescriptorInfo>),
                                                          typeof(ReflectPropertyDescriptorWindow),
                                                          new PropertyMetadata());

        /// <summary>
        /// Initializes a new instance of the <see cref="ReflectPropertyDescriptorWindow" /> class.
        /// </summary>
        public ReflectPropertyDescriptorWindow()
        {
            InitializeComponent();

            // The list is loaded once here. After that it changes only through Refresh, which
            // replaces the whole collection.
            ReflectProperties = GetCurrentPropertyList();
        }

        #region Properties

        /// <summary>
        /// Gets or sets the reflect properties retrieved by the current window object
        /// </summary>
        /// <remarks>
        /// Providing a setter enables refreshing properties of new windows by changing the
        /// value.
        /// </remarks>
        public ReadOnlyCollection<ReflectPropertyDescriptorInfo> ReflectProperties
        {
            // This is backed by the dependency property, so assigning a new collection updates the
            // DataGrid bound to it by element name.
            get { return (ReadOnlyCollection<ReflectPropertyDescriptorInfo>)GetValue(ReflectPropertiesProperty); }
            set { SetValue(ReflectPropertiesProperty, value); }
        }

        #endregion

        #region Button handler

        /// <summary>
        /// Handles a user's request to click the refresh button for the current window.
        /// </summary>
        /// <param name="sender">Sender of the event (presumably the button)</param>
        /// <param name="e">Event object.</param>
        private void RefreshButton_Click(object sender, RoutedEventArgs e)
        {
            // Each click builds a new collection instead of changing the old one. Because the
            // setter goes through SetValue, the grid rebinds to the new rows.
            ReflectProperties = GetCurrentPropertyList();
        }

        #endregion

        /// <summary>
        /// Gets the current list of property information for the editing session. 
        /// </summary>
        /// <returns>Properties available in the current editing session.</returns>
        private static ReadOnlyCollection<ReflectPropertyDescriptorInfo> GetCurrentPropertyList()
        {
            // Retrieve the list of all properties containing a reference
            var properties = ReflectPropertyDescriptorInfo.GetReflectPropertyDescriptorInfo();

            // That's a strange list, lets clean it up a little bit
            if (properties.Count == 0)
            {
                // Create a new collection to return from this method.
                var irregularProperties = new List<ReflectPropertyDescriptorInfo>(1)
                    {
                        new ReflectPropertyDescriptorInfo("No properties found with event references", "", 1)
                    };

                // An empty result is replaced by one placeholder row with a count of 1, so the
                // grid shows a message instead of going blank. Callers therefore never receive an
                // empty collection.
                properties = irregularProperties.AsReadOnly();
            }

            return properties;
        }
    }
}
