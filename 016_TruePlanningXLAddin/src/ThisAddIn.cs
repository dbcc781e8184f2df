using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Security.Permissions;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools;
using Microsoft.VisualStudio.Tools.Applications.Runtime;
using TruePlanningXLAddin.Engine;
using TruePlanningXLDAL;
using TruePlanningXLDomain;
using TruePlanningXLVM.ViewModels;

namespace TruePlanningXLAddin
{
  [StartupObject(0)]
  [PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
  public sealed partial class ThisAddIn : AddInBase
  {
    private MainViewModel myMainVM;
    private TpXlEngine myEngine;
    private TPXLApi myTpXlApi;
    internal CustomTaskPaneCollection CustomTaskPanes;
    internal SmartTagCollection VstoSmartTags;

    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    internal Microsoft.Office.Interop.Excel.Application Application;

    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    private object missing = Type.Missing;

    [EditorBrowsable(EditorBrowsableState.Never)]
    [DebuggerNonUserCode]
    public ThisAddIn(Microsoft.Office.Tools.Excel.ApplicationFactory factory, IServiceProvider serviceProvider)
      : base(factory, serviceProvider, "AddIn", "ThisAddIn")
    {
      Globals.Factory = factory;
    }

    private void Application_WorkbookOpen(Workbook Wb)
    {
      this.EnableButtons(true);
    }

    private void Application_WorkbookNew(Workbook Wb)
    {
      this.EnableButtons(true);
    }

    private void Application_WorkbookBeforeClose(Workbook Wb, ref bool Cancel)
    {
      if (this.myMainVM == null)
        return;
      if (Globals.ThisAddIn.Application.Workbooks.Count == 1)
        this.EnableButtons(false);
      this.myMainVM.ExcelClosing(Wb.Name);
    }

    private void ThisAddIn_Shutdown(object sender, EventArgs e)
    {
    }

    [DebuggerNonUserCode]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    protected override void Initialize()
    {
      base.Initialize();
      this.Application = this.GetHostItem<Microsoft.Office.Interop.Excel.Application>(typeof (Microsoft.Office.Interop.Excel.Application), "Application");
      Globals.ThisAddIn = this;
      System.Windows.Forms.Application.EnableVisualStyles();
      this.InitializeCachedData();
      this.InitializeControls();
      this.InitializeComponents();
      this.InitializeData();
    }

    [DebuggerNonUserCode]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    protected override void FinishInitialization()
    {
      this.InternalStartup();
      this.OnStartup();
    }

    [DebuggerNonUserCode]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    protected override void InitializeDataBindings()
    {
      this.BeginInitialization();
      this.BindToData();
      this.EndInitialization();
    }

    public MainViewModel GetMainVM()
    {
      if (this.myMainVM == null)
      {
        if (this.myEngine == null)
          this.myEngine = new TpXlEngine();
        this.myMainVM = this.myEngine.GetMainVM();
      }
      return this.myMainVM;
    }

    public IMsgDispenser GetMsgDispener()
    {
      return this.myEngine.GetMsgDispener();
    }

    public IFileBridge GetFileBridge()
    {
      return this.myEngine.GetFileBridge();
    }

    public IXmlBridge GetXmlBridge()
    {
      return this.myEngine.GetXmlBridge();
    }

    public IRegBridge GetRegBridge()
    {
      return this.myEngine.GetRegBridge();
    }

    public ILogManager GetLogManager()
    {
      return this.myEngine.GetLogManager();
    }

    private void ThisAddIn_SheetChange(object sender, Microsoft.Office.Interop.Excel.Range target)
    {
      bool isCalcOrNotesSheet = false;
      string sheetId = "";
      int cellCount = 0;
      if (Globals.ThisAddIn.Application.ActiveSheet.Cells[1, 1].Value != null)
      {
        sheetId = Globals.ThisAddIn.Application.ActiveSheet.Cells[1, 1].Value.ToString();
        if (sheetId == "Calculator" || sheetId == "TPXL - Notes")
          isCalcOrNotesSheet = true;
      }
      if (isCalcOrNotesSheet && target != null && target.Count < 1000000)
        cellCount = target.Count;
      object[,] values = new object[Math.Min(cellCount, 1), Math.Min(cellCount, 1)];
      if (cellCount > 1)
        values = target.Value2;
      this.myMainVM.ExcelSheetChanged(Globals.ThisAddIn.Application.ActiveSheet.Name, target.Row, target.Column, values, sheetId);
    }

    private void EnableButtons(bool enabled)
    {
      Globals.Ribbons.TpXlRibbon.btn_Open.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_Calc.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_calcLookup.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_Create.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_findingsFull.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_GetPivot.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_InputDiff.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_Prefs.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_RunCalc.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_RunCalib.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_Save.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_SaveAs.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_SelCalculators.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_SelInpMet.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_SelTemporals.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.btn_SetupCalibration.Enabled = enabled;
      Globals.Ribbons.TpXlRibbon.menu_MC.Enabled = enabled;
      if (enabled)
      {
        Globals.Ribbons.TpXlRibbon.btn_Open.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_Calc.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_calcLookup.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_Create.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_findingsFull.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_GetPivot.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_InputDiff.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_Prefs.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_RunCalc.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_RunCalib.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_Save.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_SaveAs.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_SelCalculators.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_SelInpMet.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_SelTemporals.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.btn_SetupCalibration.ScreenTip = "";
        Globals.Ribbons.TpXlRibbon.menu_MC.ScreenTip = "";
      }
      if (enabled)
        return;
      Globals.Ribbons.TpXlRibbon.btn_Open.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_Calc.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_calcLookup.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_Create.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_findingsFull.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_GetPivot.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_InputDiff.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_Prefs.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_RunCalc.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_RunCalib.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_Save.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_SaveAs.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_SelCalculators.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_SelInpMet.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_SelTemporals.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.btn_SetupCalibration.ScreenTip = "Open or create a workbook to enable.";
      Globals.Ribbons.TpXlRibbon.menu_MC.ScreenTip = "Open or create a workbook to enable.";
    }

    // Be careful to use the right MyMainVM object.
    protected override object RequestComAddInAutomationService()
    {
      if (this.myTpXlApi == null)
      {
        if (this.myEngine == null)
          this.myEngine = new TpXlEngine();
        if (this.myMainVM == null)
          this.myMainVM = this.myEngine.GetMainVM();
        this.myTpXlApi = new TPXLApi(this.myMainVM, this.myEngine);
      }
      return this.myTpXlApi;
    }

    private void InternalStartup()
    {
      this.Startup += new System.EventHandler(ThisAddIn_Startup);
      this.Shutdown += new System.EventHandler(ThisAddIn_Shutdown);
    }

    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    private void BeginInitialization()
    {
      this.BeginInit();
      this.CustomTaskPanes.BeginInit();
      this.VstoSmartTags.BeginInit();
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    [DebuggerNonUserCode]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    private void EndInitialization()
    {
      this.VstoSmartTags.EndInit();
      this.CustomTaskPanes.EndInit();
      this.EndInit();
    }

    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DebuggerNonUserCode]
    private void InitializeCachedData()
    {
      if (this.DataHost == null)
        return;
      if (this.DataHost.IsCacheInitialized)
        this.DataHost.FillCachedData(this);
    }

    [EditorBrowsable(EditorBrowsableState.Never)]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [DebuggerNonUserCode]
    private void InitializeControls()
    {
      this.CustomTaskPanes = Globals.Factory.CreateCustomTaskPaneCollection(null, null, "CustomTaskPanes", "CustomTaskPanes", this);
      this.VstoSmartTags = Globals.Factory.CreateSmartTagCollection(null, null, "VstoSmartTags", "VstoSmartTags", this);
    }

    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [DebuggerNonUserCode]
    private void InitializeData()
    {
    }

    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    private void InitializeComponents()
    {
    }

    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Never)]
    private void BindToData()
    {
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [DebuggerNonUserCode]
    private void StartCaching(string MemberName)
    {
      this.DataHost.StartCaching(this, MemberName);
    }

    [EditorBrowsable(EditorBrowsableState.Advanced)]
    [DebuggerNonUserCode]
    private void StopCaching(string MemberName)
    {
      this.DataHost.StopCaching(this, MemberName);
    }

    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    private bool IsCached(string MemberName)
    {
      return this.DataHost.IsCached(this, MemberName);
    }

    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Advanced)]
    private bool NeedsFill(string MemberName)
    {
      return this.DataHost.NeedsFill(this, MemberName);
    }

    [DebuggerNonUserCode]
    [EditorBrowsable(EditorBrowsableState.Never)]
    [GeneratedCode("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "15.0.0.0")]
    protected override void OnShutdown()
    {
      ((IDisposable) this.VstoSmartTags).Dispose();
      ((IDisposable) this.CustomTaskPanes).Dispose();
      base.OnShutdown();
    }
  }
}
