using System.Windows;

namespace BrataRex.Resources
{
    /// <summary>
    /// Interaction logic for CustomChromeWindowTemplate.xaml
    /// 
    /// Partial class definition for the BrataRex.Resources.CustomChromeWindowTemplate resource dictionary.
    /// 
    /// See the associated CustomChromeWindowTemplate.xaml file
    /// </summary>
    public partial class CustomChromeWindowTemplate : ResourceDictionary
    {
        public CustomChromeWindowTemplate()
        {
            InitializeComponent();
        }
    }
}
