// Stand-in for the Compact Framework's Microsoft.WindowsCE.Forms (MessageWindow and Message), which
// exists only on the Windows CE device. A window here is just a distinct handle; nothing sends it
// messages.
using System;
using System.Threading;

namespace Microsoft.WindowsCE.Forms
{
    public struct Message
    {
        public int Msg;
    }

    public class MessageWindow : IDisposable
    {
        private static int s_lastHandle;
        private readonly IntPtr m_hwnd = new IntPtr(Interlocked.Increment(ref s_lastHandle));

        public IntPtr Hwnd { get { return m_hwnd; } }

        protected virtual void WndProc(ref Message m)
        {
        }

        public void Dispose()
        {
        }
    }
}
