// Stand-in for the Media Center host: the add-in interfaces it loads, and the host calls that an
// add-in makes. Dialog prints what Media Center would show; CloseApplication ends the add-in's
// message loop.
using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using Microsoft.MediaCenter.Interop;

namespace Microsoft.MediaCenter.Interop
{
    /// <summary>Called with the button that closed a dialog.</summary>
    public delegate void DialogClosedCallback(int button);
}

namespace Microsoft.MediaCenter.AddIn
{
    public interface IAddInModule
    {
        void Initialize(IDictionary dictAppInfo, IDictionary dictEntryPoint);
        void Uninitialize();
    }

    public interface IAddInEntryPoint
    {
        void Launch(AddInHost host);
    }

    public class AddInHost
    {
        public HostControl HostControl { get; } = new HostControl();
    }

    public class HostControl
    {
        public void Dialog(string text, string caption, IEnumerable buttons, int timeout, bool modal,
                           string imagePath, DialogClosedCallback callback)
        {
            Console.WriteLine("Dialog '{0}': '{1}' ({2} s, picture {3}, {4})", caption, text, timeout,
                              imagePath, File.Exists(imagePath) ? "found" : "missing");
        }

        public void CloseApplication()
        {
            Application.Exit();
            Console.WriteLine("Application closed");
        }
    }
}
