namespace ScriptBuilder.Views
{
  using System.Windows.Controls;
  
  /// <summary>
  /// Interaction logic for OptionsView.xaml
  /// </summary>
  public partial class OptionsView : UserControl
  {
    /// <summary>
    /// Has no logic of its own.
    /// </summary>
    public OptionsView()
    {
      this.InitializeComponent();
    }
  }
}
