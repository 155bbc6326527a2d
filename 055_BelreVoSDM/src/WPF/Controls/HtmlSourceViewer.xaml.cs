/*
 * Non-modal window that shows HTML source as plain text. ShowSourceForHtmlElement takes the body's
 * inner HTML, or an empty string when the document has no body. It opens a viewer owned by the
 * active window and centred on it.
 */
using System.CodeDom.Compiler;
using System.Windows;
using System.Windows.Documents;
using System.Windows.Forms;

namespace BelreVo.SDM.WPF.Controls
{
    public partial class HtmlSourceViewer : Window
    {
        public HtmlSourceViewer()
        {
            InitializeComponent();
        }

        public HtmlSourceViewer(Window owner, string docTitle, string text)
        {
            InitializeComponent();
            Owner = owner;
            WindowStartupLocation = WindowStartupLocation.CenterOwner;
            Paragraph sourcecode = new Paragraph();
            sourcecode.Style = System.Windows.Application.Current.TryFindResource("FlowDocument_Text") as Style;
            // Added as a text run, so markup appears literally; a missing FlowDocument_Text style
            // leaves the paragraph with default styling.
            sourcecode.Inlines.Add(text);
            DocViewer.Document = new FlowDocument(sourcecode);
            this.Title = "HTML Source - " + docTitle;
        }

        /// <summary>
        /// Shows the source for an HTML Element.
        /// This works for either browser representation using an HTML Document.
        /// </summary>
        public static void ShowSourceForHtmlElement(HtmlDocument document, string documentTitle)
        {
            string text = document.Body == null ? "" : document.Body.InnerHtml;
            HtmlSourceViewer ws = new HtmlSourceViewer((Window)AppEnvironment.Instance.ActiveWindow, documentTitle, text);
            ws.Show();
        }
    }
}
