// Runs MCEAddIn through the example host, under Xvfb with the native stand-in preloaded, and reads
// the dialogs that the stand-in host prints.
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using MediaCenter.SilentPC.Example;
using Microsoft.Win32;
using Xunit;

namespace MediaCenter.SilentPC.Tests
{
    /// <summary>
    /// One launch for all the tests in-process, since MCEAddIn's statics outlive Uninitialize.
    /// </summary>
    public class LaunchedAddIn : IDisposable
    {
        /// <summary>
        /// Builds one launched add-in for every test: a fresh registry location gets the
        /// InstalledPath value, console output is captured, and Host starts once. Each test then
        /// sends texts through Send and compares what got printed with the line DialogLine builds.
        /// The shutdown test runs the host executable as a process of its own, so the shared launch
        /// stays up until Dispose.
        /// </summary>
        public readonly string Pictures = AppDomain.CurrentDomain.BaseDirectory.TrimEnd('/');
        private readonly StringWriter m_output = new StringWriter();

        public LaunchedAddIn()
        {
            // A new GUID gives each run its own registry folder, so values from earlier runs
            // cannot leak in.
            string sRegistry = Path.Combine(Path.GetTempPath(), "SilentPCTests-" + Guid.NewGuid().ToString("N"));
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", sRegistry);
            using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey("Software\\BRIVERIA\\ehome"))
            {
                oKey.SetValue("InstalledPath", Pictures);
            }
            // Synchronized because the display thread writes while the test thread clears and
            // reads.
            Console.SetOut(TextWriter.Synchronized(m_output));
            Host.Start();
        }

        /// <summary>Sends the texts at once, waits for the display thread and returns what it showed.</summary>
        public string Send(string sSender, params string[] saText)
        {
            // Clearing first makes each call return only the output of its own texts.
            m_output.GetStringBuilder().Clear();
            Host.Send(sSender, saText);
            // 400 ms leaves room for several 100 ms polls of the display thread.
            Thread.Sleep(400);
            return m_output.ToString();
        }

        public void Dispose()
        {
            // Stop's result is ignored here; only the separate-process test checks it.
            Host.Stop();
        }
    }

    public class MCEAddInTests : IClassFixture<LaunchedAddIn>
    {
        private readonly LaunchedAddIn m_addIn;

        public MCEAddInTests(LaunchedAddIn addIn)
        {
            m_addIn = addIn;
        }

        private string DialogLine(string sCaption, string sContent, string sPicture)
        {
            // For ("Quiet", "Fans slowed", "Silent.png") this gives "Dialog 'Quiet': 'Fans slowed'
            // (5 s, picture <Pictures>\Silent.png, found)" plus a newline.
            return "Dialog '" + sCaption + "': '" + sContent + "' (5 s, picture " + m_addIn.Pictures + "\\" + sPicture + ", found)\n";
        }

        [Fact]
        public void SilentMode_ShowsTheSilentDialogForFiveSeconds()
        {
            Assert.Equal(DialogLine("Quiet", "Fans slowed", "Silent.png"), m_addIn.Send(Host.FanTool, "1;Quiet;Fans slowed"));
        }

        [Theory]
        [InlineData("0")]
        [InlineData("7")]
        public void AnyOtherMode_ShowsTheTurboDialog(string sMode)
        {
            Assert.Equal(DialogLine("Turbo", "Full speed", "Turbo.png"), m_addIn.Send(Host.FanTool, sMode + ";Turbo;Full speed"));
        }

        [Theory]
        [InlineData("Another tool", "1;Quiet;Fans slowed")]
        [InlineData(Host.FanTool, "1;Only two")]
        [InlineData(Host.FanTool, "x;Quiet;Fans slowed")]
        public void OtherSendersShortOrNonNumericMessages_ShowNothing(string sSender, string sText)
        {
            Assert.Equal("", m_addIn.Send(sSender, sText));
        }

        [Fact]
        public void MessagesBetweenTwoPolls_ShowOnlyTheLatest()
        {
            // Both texts go in one Invoke pass, so they land before the next poll.
            Assert.Equal(DialogLine("Second", "shown", "Turbo.png"), m_addIn.Send(Host.FanTool, "1;First;dropped", "0;Second;shown"));
        }

        [Fact]
        public void Uninitialize_EndsTheDisplayThreadAndLaunchReturns()
        {
            // Exit code 0 means Launch returned within Stop's 10 seconds.
            ProcessStartInfo oStart = new ProcessStartInfo(Path.Combine(m_addIn.Pictures, "SilentPCHost.exe"), "\"1;Quiet;Fans slowed\"");
            oStart.UseShellExecute = false;
            oStart.RedirectStandardOutput = true;
            using (Process oHost = Process.Start(oStart))
            {
                Assert.True(oHost.WaitForExit(30000));
                Assert.Equal(0, oHost.ExitCode);
                Assert.Equal(DialogLine("Quiet", "Fans slowed", "Silent.png") + "Application closed\n", oHost.StandardOutput.ReadToEnd());
            }
        }
    }
}
