/*
 * Shows a host dialog each time another process sends a window message that asks for one. Launch
 * reads an install folder from the registry, starts a background display thread and then runs a
 * hidden MsgForm message loop on the calling thread. MsgForm.WndProc checks WM_COPYDATA messages
 * and turns their text into a state, a caption and a content string, which it hands over through
 * SwitchState. ShowDialog polls these shared static fields under m_oStateLock and shows a dialog
 * with the Silent or Turbo image. Uninitialize sets the exit flag, waits for the display thread
 * and closes the host application.
 */
using System;
using System.Collections;
using Microsoft.Win32;
using Microsoft.MediaCenter.AddIn;
using Microsoft.MediaCenter.Interop;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Threading;

namespace MediaCenter.SilentPC
{
    public class MCEAddIn : MarshalByRefObject, IAddInModule, IAddInEntryPoint
    {
        /// <summary>
        /// The display thread shows the Silent image for 1 and does nothing for 2. Any other
        /// number, not just 0, takes the Turbo branch, so a message starting "7;" shows the Turbo
        /// image.
        /// </summary>
        private const int STATE_TURBO = 0;
        private const int STATE_SILENT = 1;
        private const int STATE_NONE = 2;

        private static int m_nState = STATE_NONE;
        private static object m_oStateLock = new object();

        private static AddInHost m_oAddInHost;
        /// <summary>
        /// The display loop checks this flag once per pass, so it stops only after its current
        /// dialog call and 100 ms sleep are done.
        /// </summary>
        private static bool m_blExit = false;
        private static string m_sPath;

        private static Thread m_shower;
        private static string m_sCaption;
        private static string m_sContent;

        public MCEAddIn()
        {
            // Until the first message arrives, the caption and content are 60 spaces.
            m_sCaption = new String(' ', 60);
            m_sContent = new String(' ', 60);
        }

        public void Initialize(IDictionary dictAppInfo, IDictionary dictEntryPoint)
        {
        }

        public void Uninitialize()
        {
            if (m_shower != null)
            {
                if (m_shower.IsAlive)
                {
                    // The flag must be set before Join; otherwise the loop never ends and Join
                    // blocks forever.
                    m_blExit = true;
                    m_shower.Join();
                }
            }

            if (m_oAddInHost.HostControl != null)
            {
                m_oAddInHost.HostControl.CloseApplication();
            }
        }

        public void Launch(AddInHost oAddInHost)
        {
            RegistryKey objKey = Registry.LocalMachine.OpenSubKey(
                                        "Software\\BRIVERIA\\ehome");

            // InstalledPath names the folder that ShowDialog uses to build the Silent.png and
            // Turbo.png paths.
            m_sPath = objKey.GetValue("InstalledPath").ToString();

            objKey.Close();

            // The thread starts before m_oAddInHost is assigned, but it touches the host only
            // after a message changes the state. Messages are handled only once Application.Run
            // pumps, which happens after the assignment.
            m_shower = new Thread(new ThreadStart(ShowDialog));
            m_shower.Start();
            m_oAddInHost = oAddInHost;

            MsgForm oMsgForm = new MsgForm(this);
            // Run blocks Launch until the form closes, and its message pump is what delivers
            // WM_COPYDATA to MsgForm.WndProc.
            System.Windows.Forms.Application.Run(oMsgForm);//necessary
        }

        /// <summary>
        /// Called on the UI thread from WndProc; the display thread reads these values under the
        /// same lock.
        /// </summary>
        public void SwitchState(int nSilent, string sCaption, string sContent)
        {
            lock (m_oStateLock)
            {
                m_nState = nSilent;
                m_sCaption = sCaption;
                m_sContent = sContent;
            }
        }

        private static void ShowDialog()
        {
            string sCaption = new String(' ', 60);
            string sContent = new String(' ', 60);

            int nState = STATE_NONE;

            while (!m_blExit) 
            {
                // Take the pending state with its caption and content and reset it to none in one
                // step, so each message shows one dialog; if several messages arrive between polls,
                // only the latest is shown.
                lock (m_oStateLock)
                {
                    nState = m_nState;
                    m_nState = STATE_NONE;
                    sCaption = m_sCaption;
                    sContent = m_sContent;
                }

                if (nState != STATE_NONE)
                {
                    // Each dialog gets a single button code, 1.
                    IEnumerable oButtons = new Object[] { 1 };

                    if (nState == STATE_SILENT)
                    {
                        m_oAddInHost.HostControl.Dialog(sContent, sCaption, oButtons, 5,
                                        true, m_sPath + "\\Silent.png", null);
                    }
                    else //State Turbo
                    {
                        m_oAddInHost.HostControl.Dialog(sContent, sCaption, oButtons, 5,
                                        true, m_sPath + "\\Turbo.png", null);
                    }
                }

                // This pause sets the polling rate, so a new state is shown at most about 100 ms
                // after SwitchState.
                Thread.Sleep(100);			
            }
        }
	}

    public class MsgForm : System.Windows.Forms.Form 
    {     
        /// <summary>
        /// This is the Win32 WM_COPYDATA message (0x4A).
        /// </summary>
        public const int WM_COPYDATA    = 74;

        public const int GWL_EXSTYLE    = -20;
        /// <summary>
        /// A tool window does not appear in the Alt+Tab list.
        /// </summary>
        public const int WS_EX_TOOLWINDOW = 0x80;

        private MCEAddIn m_oAddin;

        [DllImport("kernel32.dll", EntryPoint = "GlobalGetAtomName", CharSet = CharSet.Unicode, CallingConvention = CallingConvention.StdCall )]
        public static extern uint GlobalGetAtomName( 
          short nAtom, [Out] char[] lpBuffer, int nSize );

        [DllImport("user32.dll", EntryPoint="SetWindowLong")]
        public static extern int SetWindowLong(IntPtr hWnd,int index,int value);

        [DllImport("user32.dll", EntryPoint="GetWindowLong")]
        public static extern int GetWindowLong(IntPtr hWnd,int index);

        [StructLayout(LayoutKind.Sequential)]
        private struct COPYDATASTRUCT
        {
            public IntPtr dwData;
            public int cbData;
            [MarshalAs(UnmanagedType.LPStr)]
            public string lpData;
        }

        public MsgForm(MCEAddIn addin)
        {
            m_oAddin = addin;
            InitializeComponent();        
        }
        private void InitializeComponent()
        {
            this.Text = "BRIVERIA Silent PC Message Receiver";
            this.Load += new EventHandler(MsgForm_Load);
        }

        private void MsgForm_Load(object sender, System.EventArgs e) 
        {       
            // The form only exists to own a window handle for messages, so it is never shown.
            // ShowInTaskbar recreates the handle, so it comes first: after Minimized it hangs Mono.
            ShowInTaskbar=false;
            WindowState = FormWindowState.Minimized;
            Visible = false;

            // Get the old style of form window                                      
            // Then add ToolWindow style to the old.
            int oldStyle = GetWindowLong(this.Handle,GWL_EXSTYLE);            
            SetWindowLong(this.Handle,GWL_EXSTYLE,oldStyle | WS_EX_TOOLWINDOW);                  
        }
        
        protected override void WndProc(ref System.Windows.Forms.Message m)
        {           
            if (m.Msg == WM_COPYDATA)
            {
                COPYDATASTRUCT cpd = (COPYDATASTRUCT)m.GetLParam(typeof(COPYDATASTRUCT));

                char[] buffer = new char[ 100 ];
                // The atom id is cut down to a short, and at most 100 characters of its name are
                // read into the buffer.
                GlobalGetAtomName((short)(int)cpd.dwData, buffer, 100 );
                string sAppName = new string(buffer);
                if (sAppName.CompareTo("BRIVERIA Silent PC") == 0)
                {
                    if (cpd.lpData != null)
                    {
                        // For example, "1;Quiet;Fans slowed" gives state 1, caption "Quiet" and
                        // content "Fans slowed". Fields after the third are ignored. A message
                        // with fewer than three fields or a non-numeric first field is dropped
                        // without notice.
                        string[] saSplit = cpd.lpData.Split(';');

                        int nSilent;
                        if (saSplit.Length >= 3 && int.TryParse(saSplit[0], out nSilent))
                        {
                            m_oAddin.SwitchState(nSilent, saSplit[1],
                                                 saSplit[2]);
                        }
                    }
                }
            }
            // Every message, WM_COPYDATA included, still goes to the default handling.
            base.WndProc(ref m);                    
        }
    }
}
