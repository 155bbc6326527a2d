/*
 * Page for exercising log4net. It logs the typed message at each selected level with a nested
 * exception attached, and it can throw an exception that no handler here catches.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using log4net;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for LoggingDemo.xaml
    /// </summary>
    public partial class LoggingDemo : Page
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(LoggingDemo));

        public LoggingDemo()
        {
            InitializeComponent();
        }

        private void SendMsgButton_Click(object sender, RoutedEventArgs e)
        {
            string msg = MsgBx.Text;
            // The same two-level exception is attached to every log call, so the output shows how
            // inner exceptions are written.
            var ex = new Exception("Outer exception", new Exception("Inner exception"));
            if (DebugRb.IsChecked.Value)
                Log.Debug(msg, ex);
            if (InfoRb.IsChecked.Value)
                Log.Info(msg, ex);
            if (WarnRb.IsChecked.Value)
                Log.Warn(msg, ex);
            if (ErrorRb.IsChecked.Value)
                Log.Error(msg, ex);
            if (FatalRb.IsChecked.Value)
                Log.Fatal(msg, ex);
        }

        private void ExceptionButton_Click(object sender, RoutedEventArgs e)
        {
            // Raised from the click handler with nothing catching it, so it leaves the page as an
            // unhandled exception.
            throw new Exception("This is a test unhandled exception. It has an inner Exception",
                new Exception("I am the inner exception"));
        }
    }
}
