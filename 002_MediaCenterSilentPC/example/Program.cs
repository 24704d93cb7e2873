// Does Media Center's part and the fan-control tool's part for the Silent PC add-in: creates
// MCEAddIn, launches it on a thread of its own, sends each command-line argument to its message
// window as the fan tool's WM_COPYDATA, then uninitializes it.
using System;
using System.Collections;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Microsoft.MediaCenter.AddIn;

namespace MediaCenter.SilentPC.Example
{
    public static class Host
    {
        /// <summary>The atom name that MsgForm accepts messages from.</summary>
        public const string FanTool = "BRIVERIA Silent PC";

        private static MCEAddIn m_oAddIn;
        private static Thread m_launcher;
        private static MsgForm m_oForm;

        [StructLayout(LayoutKind.Sequential)]
        private struct COPYDATASTRUCT
        {
            public IntPtr dwData;
            public int cbData;
            [MarshalAs(UnmanagedType.LPStr)]
            public string lpData;
        }

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        private static extern ushort GlobalAddAtom(string lpString);

        public static int Main(string[] args)
        {
            Start();
            foreach (string sText in args)
            {
                Send(FanTool, sText);
                // Gives the display thread, which polls every 100 ms, time to show it.
                Thread.Sleep(300);
            }
            return Stop() ? 0 : 1;
        }

        /// <summary>Initializes and launches the add-in, and waits for its message window.</summary>
        public static void Start()
        {
            m_oAddIn = new MCEAddIn();
            m_oAddIn.Initialize(new Hashtable(), new Hashtable());
            m_launcher = new Thread(() => m_oAddIn.Launch(new AddInHost()));
            m_launcher.IsBackground = true;
            m_launcher.Start();
            while (m_oForm == null)
            {
                Thread.Sleep(50);
                foreach (Form oForm in Application.OpenForms)
                {
                    if (oForm is MsgForm && oForm.IsHandleCreated)
                        m_oForm = (MsgForm)oForm;
                }
            }
        }

        /// <summary>
        /// Sends each text as the named sender's WM_COPYDATA to the message window's procedure,
        /// all on one pass of the window's own thread.
        /// </summary>
        public static void Send(string sSender, params string[] saText)
        {
            IntPtr dwData = (IntPtr)GlobalAddAtom(sSender);
            MethodInfo wndProc = typeof(MsgForm).GetMethod("WndProc", BindingFlags.Instance | BindingFlags.NonPublic);
            m_oForm.Invoke(new MethodInvoker(() =>
            {
                foreach (string sText in saText)
                {
                    COPYDATASTRUCT cpd = new COPYDATASTRUCT();
                    cpd.dwData = dwData;
                    cpd.cbData = sText.Length + 1;
                    cpd.lpData = sText;
                    IntPtr lParam = Marshal.AllocHGlobal(Marshal.SizeOf(cpd));
                    Marshal.StructureToPtr(cpd, lParam, false);
                    wndProc.Invoke(m_oForm, new object[] {
                        Message.Create(m_oForm.Handle, MsgForm.WM_COPYDATA, IntPtr.Zero, lParam) });
                    Marshal.DestroyStructure(lParam, typeof(COPYDATASTRUCT));
                    Marshal.FreeHGlobal(lParam);
                }
            }));
        }

        /// <summary>Uninitializes the add-in and tells whether Launch returned within 10 seconds.</summary>
        public static bool Stop()
        {
            m_oAddIn.Uninitialize();
            return m_launcher.Join(10000);
        }
    }
}
