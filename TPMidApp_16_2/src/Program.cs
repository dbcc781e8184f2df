using System;
using System.IO;
using System.Linq;
using System.IO.Pipes;
using TPMidShared;
using TrueViewerLib;

namespace TPMidApp_16_2
{
    /// <summary>
    /// The middle program between the Excel add-in and TruePlanning 16.2: it serves the pipe named
    /// on its command line, hands each JSON command line to TP2016_2 and writes back its answer,
    /// one line each, until the add-in sends CLOSE or goes away.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.Error.WriteLine("usage: TPMidApp_16_2.exe <pipe name>");
                return 1;
            }
            TP2016_2 engine = new TP2016_2();
            engine.LogMsgEvent += (s, e) => Log(e.Msg);
            using (NamedPipeServerStream pipe = new NamedPipeServerStream(args[0], PipeDirection.InOut))
            {
                pipe.WaitForConnection();
                StreamReader reader = new StreamReader(pipe);
                StreamWriter writer = new StreamWriter(pipe) { AutoFlush = true };
                string line;
                while ((line = reader.ReadLine()) != null && line != Constants.CmdClose)
                {
                    writer.WriteLine(Answer(engine, line).Replace("\r", " ").Replace("\n", " "));
                }
            }
            return 0;
        }

        /// <summary>
        /// A new project is made here and then opened by TP2016_2; MidCommands answers the commands
        /// TP2016_2 lacks; the rest is TP2016_2's.
        /// </summary>
        private static string Answer(TP2016_2 engine, string line)
        {
            try
            {
                if (JsonTools.ProcessForCmdAndCmdData(line).FirstOrDefault() != Constants.CmdCreateproject)
                {
                    return MidCommands.Answer(engine, line) ?? engine.ProcessCommand(line);
                }
                return engine.ProcessCommand(JsonTools.GenerateSimpleJsonCmdString(Constants.CmdOpenProject, ProjectCreator.Create(line)));
            }
            catch (Exception ex)
            {
                Log(ex.ToString());
                return JsonTools.GenerateSimpleJsonCmdString(Constants.CmdError, ex.GetBaseException().Message);
            }
        }

        private static void Log(string msg)
        {
            File.AppendAllText(Path.Combine(Path.GetTempPath(), Constants.LogPath), DateTime.Now.ToString("s") + " " + msg + Environment.NewLine);
        }
    }
}
