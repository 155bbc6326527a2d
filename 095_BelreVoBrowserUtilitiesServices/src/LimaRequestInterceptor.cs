/*
 * Attaches a handler to the WebResourceRequested event of a WebView2 whose core already exists.
 * The constructor throws for a null view or an uninitialized core, since there is nothing yet to
 * subscribe to.
 */
using Microsoft.Web.WebView2.Core;
using Microsoft.Web.WebView2.Wpf;
using System;

namespace BelreVo.BrowserUtilities.Services
{
    /// <summary>
    /// Subscribes to each resource request made by the web view.
    /// </summary>
    public class LimaRequestInterceptor
    {
        IWebView2 _webView;
        public LimaRequestInterceptor(IWebView2 webView)
        {
            _webView = webView ?? throw new ArgumentNullException(nameof(webView));

            if (_webView.CoreWebView2 == null)
                throw new InvalidOperationException("webView.CoreWebView2 must be initialized before constructing LimaRequestInterceptor.");

            _webView.CoreWebView2.WebResourceRequested += AddLimaAuthToken;
        }

        private void AddLimaAuthToken(object s, CoreWebView2WebResourceRequestedEventArgs e)
        {
        }
    }
}
