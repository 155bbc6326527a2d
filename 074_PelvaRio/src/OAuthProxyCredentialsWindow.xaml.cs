/*
 * Modal prompt for web proxy credentials. The caller passes the number of earlier rejections and
 * shows the window. After a true DialogResult, the caller reads the trimmed username and the raw
 * password from the two properties.
 */
using System.Windows;

namespace PelvaRio
{
    /// <summary>
    /// Interaction logic for OAuthProxyCredentialsWindow.xaml
    /// </summary>
    public partial class OAuthProxyCredentialsWindow : Window
    {
        public string ProxyUsername
        {
            // The name is trimmed on each read, so leading and trailing spaces are dropped.
            get { return Text_ProxyUsername.Text.Trim(); }
        }

        public string ProxyPassword
        {
            get { return ProxyPasswordBox.Password; }
        }

        public OAuthProxyCredentialsWindow(int failedAttempts = 0)
        {
            InitializeComponent();

            // A count of 2, for example, switches the texts to the ErrorText style, shows the
            // password-changed hint and displays "Failed login attempt: 2". A count of zero or
            // less keeps the plain request.
            if (failedAttempts > 0)
            {
                StatusText.Text = "Your company's internal web proxy server did not accept the web proxy username and password that you had entered.";
                StatusText.Style = (Style)this.FindResource("ErrorText");
                HintText.Style = (Style)this.FindResource("ErrorText");
                PasswordChangedText.Visibility = Visibility.Visible;
                NotSureText.Style = (Style)this.FindResource("ErrorText");

                FailedAttemptsText.Text = string.Format("Failed login attempt: {0}", failedAttempts);
                FailedAttemptsText.Visibility = Visibility.Visible;
            }
            else
            {
                StatusText.Text = "Your company's internal web proxy server requires you to enter your web proxy username and password for web access.";
            }

            Loaded += (s, e) => { Text_ProxyUsername.Focus(); };
        }

        private void ContinueButton_Click(object sender, RoutedEventArgs e)
        {
            // A blank or whitespace-only username, or an empty password, leaves the dialog open
            // with no message.
            if (string.IsNullOrWhiteSpace(Text_ProxyUsername.Text) || ProxyPasswordBox.SecurePassword.Length == 0)
            {
                return;
            }

            DialogResult = true;
        }
    }
}
