using System;
using System.Windows.Forms;

namespace KePubReaderControl
{
    public static class ChromeWidgetHandleFinder
    {
        private const string ChromeWidgetName = "Chrome_RenderWidgetHostHWND";

        /// <summary>Finds the browser's render widget among its child windows.</summary>
        public static bool TryFindHandle(Control browser, out IntPtr chromeWidgetHandle)
        {
            chromeWidgetHandle = IntPtr.Zero;
            foreach (Control child in browser.Controls.Find(ChromeWidgetName, true))
            {
                if (child.IsHandleCreated)
                {
                    chromeWidgetHandle = child.Handle;
                    return true;
                }
            }
            return false;
        }
    }

    /// <summary>
    /// Watches the render widget's messages: a click inside the page activates the host's form,
    /// which the widget would otherwise keep to itself.
    /// </summary>
    public class ChromeWidgetMessageInterceptor : NativeWindow
    {
        private const int WM_MOUSEACTIVATE = 0x0021;
        private const int WM_LBUTTONDOWN = 0x0201;

        public ChromeWidgetMessageInterceptor(IntPtr chromeWidgetHandle)
        {
            AssignHandle(chromeWidgetHandle);
        }

        protected override void WndProc(ref Message m)
        {
            if (m.Msg == WM_MOUSEACTIVATE || m.Msg == WM_LBUTTONDOWN)
                Control.FromChildHandle(Handle)?.FindForm()?.Activate();
            base.WndProc(ref m);
        }
    }
}
