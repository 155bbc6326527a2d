/*
 * A Windows Forms host that takes keyboard messages from WPF's accelerator path and offers them to
 * the hosted Windows Forms control. TranslateAccelerator rewraps the WPF MSG as a Windows Forms
 * Message and returns the child's PreProcessMessage result, which tells WPF whether the key was
 * consumed.
 */
namespace BelreVo.Platform.Presentation
{
    using System.Windows.Input;
    using System.Windows.Interop;
    using System.Windows.Forms.Integration;
    using InteropMessage = System.Windows.Forms.Message;

    /// <summary>
    /// Host that implements accept accelerated keyboard input from nested HwndSource instances.
    /// </summary>
    public class KeyboardAwareWindowsFormsHost : 
        WindowsFormsHost, 
        IKeyboardInputSink
    {
        private const int WM_KEYDOWN = 0x0100;
        private const int WM_KEYUP = 0x0101;
        private const int WM_SYSKEYDOWN = 0x0104;
        private const int WM_SYSKEYUP = 0x0105;

        bool IKeyboardInputSink.TranslateAccelerator(ref MSG msg, ModifierKeys modifierKeys)
        {
            if (this.Child != null && IsKeyboardMsg(msg.message))
            {
                InteropMessage message = new InteropMessage()
                {
                    HWnd = msg.hwnd,
                    Msg = (int)msg.message,
                    WParam = msg.wParam,
                    LParam = msg.lParam
                };

                return this.Child.PreProcessMessage(ref message);
            }

            // With no child or with a message that is not a key message, the result is false and
            // the key counts as unhandled.
            return false;
        }

        private static bool IsKeyboardMsg(int msg)
        {
            // Accepts key down/up and system key down/up. For example, 0x0101 passes, while 0x0102
            // and 0x0103 lie between the two ranges and are rejected.
            return (msg >= WM_KEYDOWN) && (msg <= WM_KEYUP) || (msg >= WM_SYSKEYDOWN) && (msg <= WM_SYSKEYUP);
        }
    }
}
