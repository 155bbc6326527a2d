/*
 * NullPostMessageDelegate discards every message, while PostMessageDelegateImpl forwards each one
 * unchanged to the application's SendBrowserMessage.
 */
namespace BelreVo.Platform.Browser
{
    public class NullPostMessageDelegate : PostMessageDelegate
    {
        public void Send(string message)
        {
        }
    }

    public class PostMessageDelegateImpl : PostMessageDelegate
    {
        private readonly BrowserApplicationInterface app;

        public PostMessageDelegateImpl(BrowserApplicationInterface app)
        {
            this.app = app;
        }

        public void Send(string message)
        {
            app.SendBrowserMessage(message);
        }
    }
}
