// Stand-in for the Compact Framework's Microsoft.WindowsCE.Forms, which is not to be had off the
// device: only what the code uses. A MessageWindow's Hwnd is a window of the terminal's stand-in
// (stubs/device); a Windows Forms timer takes its posted messages off the queue and hands them to
// WndProc on the thread that made it.
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace Microsoft.WindowsCE.Forms
{
    public struct Message
    {
        public IntPtr HWnd;
        public int Msg;
        public IntPtr WParam;
        public IntPtr LParam;
    }

    public class MessageWindow : IDisposable
    {
        [DllImport("coredll")]
        private static extern IntPtr CreateMessageWindow();

        [DllImport("coredll")]
        private static extern bool DestroyWindow(IntPtr hWnd);

        [DllImport("coredll")]
        private static extern bool GetPostedMessage(IntPtr hWnd, out int msg, out IntPtr wParam, out IntPtr lParam);

        private readonly Timer timer = new Timer();

        public IntPtr Hwnd { get; }

        public MessageWindow()
        {
            Hwnd = CreateMessageWindow();
            timer.Interval = 50;
            timer.Tick += delegate
            {
                Message m = new Message { HWnd = Hwnd };
                while (GetPostedMessage(Hwnd, out m.Msg, out m.WParam, out m.LParam))
                {
                    WndProc(ref m);
                }
            };
            timer.Enabled = true;
        }

        protected virtual void WndProc(ref Message m)
        {
        }

        public void Dispose()
        {
            timer.Dispose();
            DestroyWindow(Hwnd);
        }
    }
}
