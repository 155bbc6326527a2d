/*
 * Page for trying HtmlDialog. It copies the page's inputs into a new dialog, shows it modeless or
 * modal, and prints the dialog's results when it closes. Each click builds a separate dialog, and
 * PrepareDialog subscribes the closed handler, which lists the results and then disposes that
 * dialog.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using BelreVo.Interop.BrowserMp;
using BelreVo.Platform.ApplicationInterface;
using BelreVo.Platform.Dialogs;
using BelreVo.Platform.Presentation;
using BelreVo.Platform.Presentation.Theming;

namespace HDA.Demos
{
    /// <summary>
    /// Interaction logic for HtmlDialogDemo.xaml
    /// </summary>
    public partial class HtmlDialogDemo : Page
    {
        private readonly BrowserMpInit browserMpInit = new BrowserMpInitClass();

        public HtmlDialogDemo()
        {
            this.InitializeComponent();
            this.UrlBox.Text = "http://devhost.example/~demo/ArgumentsDialog.html";
        }

        private void Open_Click(object sender, RoutedEventArgs e)
        {
            HtmlDialog htmlDialog = new HtmlDialog();
            this.PrepareDialog(htmlDialog);
            htmlDialog.Show();
        }

        private void OpenModal_Click(object sender, RoutedEventArgs e)
        {
            HtmlDialog htmlDialog = new HtmlDialog();
            this.PrepareDialog(htmlDialog);
            htmlDialog.ShowModal();
        }

        private void PrepareDialog(HtmlDialog htmlDialog)
        {
            bool useHtml = this.UseHtmlCheckBox.IsChecked.GetValueOrDefault();
            // When the checkbox is off, Html is set to null; the URL is assigned either way.
            htmlDialog.Html = useHtml ? this.HtmlBox.Text : null;
            htmlDialog.Url = this.UrlBox.Text;
            htmlDialog.Closed += this.htmlDialog_Closed;
            htmlDialog.Arguments = new[] { this.ArgumentsBox0.Text, this.ArgumentsBox1.Text, this.ArgumentsBox2.Text };
            // The theme name comes from the selected combo item's string content and is looked up
            // in the BelreVo theme set.
            htmlDialog.Theme = ThemeInfo.GetKnownTheme("BelreVo", (this.ThemeBox.SelectedItem as ComboBoxItem).Content as string);
            htmlDialog.InitialHeight = 800;
            htmlDialog.InitialWidth = 1200;
            htmlDialog.StartHidden = this.StartHiddenCheckBox.IsChecked.GetValueOrDefault();
            htmlDialog.Service = this.ServiceBox.Text;
        }

        private void htmlDialog_Closed(object sender, EventArgs e)
        {
            HtmlDialog htmlDialog = sender as HtmlDialog;
            int i = 0;
            // The counter i is captured and incremented as ToArray enumerates, so results a and b
            // give "DialogResults[0] = a" and "DialogResults[1] = b", one per line.
            string str = String.Concat(htmlDialog.DialogResults.Select((r) => String.Format("DialogResults[{0}] = {1}\n", i++, r)).ToArray());
            this.ResultBox.Text = str;
            // Disposed only after its results have been read.
            htmlDialog.Dispose();
        }
    }
}
