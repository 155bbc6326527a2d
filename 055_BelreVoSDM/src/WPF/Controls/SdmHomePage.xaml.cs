/*
 * Code-behind for the home page user control; it only loads its XAML content and adds no
 * behaviour.
 */
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Controls;
using EvtaTra.Utilities;
using BelreVo.SDM.WPF.ViewModels.Document;
using BelreVo.SDM.WPF.ViewModels.Favorites;

namespace BelreVo.SDM.WPF.Controls
{
    // Interaction logic for SdmHomePage.xaml
    public partial class SdmHomePage : UserControl
    {
        public SdmHomePage()
        {
            InitializeComponent();
        }
    }
}
