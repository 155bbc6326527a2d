using System.Windows;

namespace TelneTec
{
    public partial class App : Application
    {
    }
}
