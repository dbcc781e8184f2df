using System;
using System.Diagnostics;
using System.IO;
using System.IO.Pipes;
using Newtonsoft.Json.Linq;
using TruePlanningXLDomain;
using Mid = TPMidShared.Constants;

namespace TruePlanningXLBrain
{
    /// <summary>
    /// The add-in's end of the pipe to TPMidApp_16_2.exe, the program that runs TruePlanning. The
    /// program is started, beside this assembly, on the first command; each command is one JSON
    /// line and gets one JSON line back. Close sends ClosePipeCommand and the program ends.
    /// </summary>
    public class TPMidClient : IDisposable
    {
        private Process myProcess;
        private NamedPipeClientStream myPipe;
        private StreamReader myReader;
        private StreamWriter myWriter;

        public bool IsRunning => myPipe != null && myPipe.IsConnected;

        /// <summary>
        /// Sends the command and returns the answer; an Error answer throws with its text.
        /// </summary>
        public JObject Send(string command, string cmdData, JObject more = null)
        {
            JObject msg = new JObject { ["Command"] = command, ["CmdData"] = cmdData };
            if (more != null)
            {
                msg.Merge(more);
            }
            Start();
            myWriter.WriteLine(msg.ToString(Newtonsoft.Json.Formatting.None));
            string answer = myReader.ReadLine();
            if (answer == null)
            {
                throw new IOException(Constants.TPMidAppExeName + " ended without an answer to " + command);
            }
            JObject ret = answer.Length == 0 ? new JObject { ["Command"] = Mid.CmdSuccess } : JObject.Parse(answer);
            if ((string)ret["Command"] == Mid.CmdError)
            {
                throw new Exception((string)ret["CmdData"]);
            }
            return ret;
        }

        private void Start()
        {
            if (IsRunning)
            {
                return;
            }
            string pipeName = "TPMidApp_16_2_" + Process.GetCurrentProcess().Id;
            string exe = Path.Combine(Path.GetDirectoryName(typeof(TPMidClient).Assembly.Location), Constants.TPMidAppExeName);
            ProcessStartInfo psi = Type.GetType("Mono.Runtime") == null
                ? new ProcessStartInfo(exe, pipeName)
                : new ProcessStartInfo("mono", "\"" + exe + "\" " + pipeName);
            psi.UseShellExecute = false;
            psi.CreateNoWindow = true;
            myProcess = Process.Start(psi);
            myPipe = new NamedPipeClientStream(".", pipeName, PipeDirection.InOut);
            myPipe.Connect(30000);
            myReader = new StreamReader(myPipe);
            myWriter = new StreamWriter(myPipe) { AutoFlush = true };
        }

        /// <summary>Ends the program, which closes the project without saving.</summary>
        public void Close()
        {
            if (IsRunning)
            {
                myWriter.WriteLine(Constants.ClosePipeCommand);
                myProcess.WaitForExit(30000);
            }
            myPipe?.Dispose();
            myPipe = null;
            myProcess = null;
        }

        public void Dispose()
        {
            Close();
        }
    }
}
