using System;
using System.IO;
using TruePlanningXLBrain;
using TruePlanningXLDAL;
using TruePlanningXLDomain;
using TruePlanningXLVM.ViewModels;

namespace TruePlanningXLAddin.Engine
{
    /// <summary>
    /// Makes the add-in's parts and joins them: the message dispenser, the file, XML, registry
    /// and log bridges, the brain over Excel's application, and the main view model over the brain.
    /// Its data folder is the one TruePlanning names in the registry, else the user's local
    /// application data.
    /// </summary>
    public class TpXlEngine
    {
        private readonly MsgDispenser myMsg = new MsgDispenser();
        private readonly FileBridge myFiles = new FileBridge();
        private readonly XmlBridge myXml = new XmlBridge();
        private readonly RegBridge myReg = new RegBridge();
        private readonly LogManager myLog;
        private readonly MainViewModel myMainVM;

        public TpXlEngine()
        {
            string folder = Path.Combine(myReg.GetValue(Constants.TPTopRegPath, Constants.TPAppDataRegKey,
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)), "TruePlanningXL");
            myLog = new LogManager(Path.Combine(folder, Constants.LogFile));
            Brain brain = new Brain(Globals.ThisAddIn.Application, myMsg, myFiles, myXml, myLog, folder);
            myMainVM = new MainViewModel(brain, Constants.RegVersionTP2016_2);
        }

        public MainViewModel GetMainVM() => myMainVM;
        public IMsgDispenser GetMsgDispener() => myMsg;
        public IFileBridge GetFileBridge() => myFiles;
        public IXmlBridge GetXmlBridge() => myXml;
        public IRegBridge GetRegBridge() => myReg;
        public ILogManager GetLogManager() => myLog;
    }
}
