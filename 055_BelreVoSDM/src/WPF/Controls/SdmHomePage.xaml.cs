using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Couch;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Favorites;
using BelreVo.SDM.WPF.ViewModels.History;
using BelreVo.SDM.WPF.ViewModels.OneXml;
using SDMUtilities.Utilities.Environment;

namespace BelreVo.SDM.WPF.Controls
{
    // Interaction logic for SdmHomePage.xaml
    public partial class SdmHomePage : UserControl
    {
        /// <summary>
        /// The start page has no code-behind logic. Its content comes entirely from the XAML.
        /// </summary>
        public SdmHomePage()
        {
            InitializeComponent();
        }
    }
}
