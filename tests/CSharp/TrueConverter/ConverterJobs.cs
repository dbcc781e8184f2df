using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using CalmeBexApiBL;
using LanviNia;
using TPDomain;
using TruePlanningStandIn;
using Api = TruePlanningApi_16_2;
using Excel = Microsoft.Office.Interop.Excel;

namespace Program.Tests.TrueConverter
{
    /// <summary>
    /// TrueConverter's jobs (027's TpToAceit and SMReport) behind the lines that make TruePlanning
    /// or Excel through COM, which Mono can't: the stand-in application (or Excel's) is handed in
    /// where the code holds the one it made, and the job's steps follow as the code runs them.
    /// </summary>
    internal static class ConverterJobs
    {
        /// <summary>The window as TpToAceit asks it: the unique ids taken as offered, the WBS given.</summary>
        internal class Engine : IGuiEngine
        {
            public string Wbs;
            public readonly List<string> Offered = new List<string>();
            public event EventHandler<IGuiEngine_SetStatus> SetStatusEvent;
            public void SetStatus(string inMsg) { }
            public string GetSelectedWbsName(List<string> names) { Offered.AddRange(names); return Wbs; }
            public Tuple<object[,], int, int> GetUpdatedUniqueIds(Tuple<object[,], int, int> inT) { return inT; }
            public void DisplayMsg(string msg) { }
        }

        internal static TpToAceit Converter(Engine engine, List<string> messages)
        {
            var msg = new CalmeBexGenMsg();
            msg.DisplayMessageEvent += (s, e) => messages.Add(e.Msg);
            return new TpToAceit(msg, engine, new global::TrueConverter.Engines.SensitvityData());
        }

        internal static object Call(object target, string method, params object[] args)
        {
            MethodInfo m = target.GetType().GetMethods(BindingFlags.NonPublic | BindingFlags.Instance).Single(x => x.Name == method && x.GetParameters().Length == args.Length);
            try
            {
                return m.Invoke(target, args);
            }
            catch (TargetInvocationException e)
            {
                System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        internal static void Set(object target, string field, object value)
        {
            target.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).SetValue(target, value);
        }

        /// <summary>ACEIT import: the bridge's read of the worksheet view in the application handed in, then Run.</summary>
        internal static void AceitImport(TpToAceit converter, string file, string workbook)
        {
            object worksheet = Call(new TP2016SR2Bridge(), "GetWorksheetData", (Api.Application)new TruePlanning162(), file);
            Call(converter, "Run", file, workbook, worksheet);
        }

        /// <summary>The project opened and calculated as LoadAndCalcProjectFromFile does, in the application handed in.</summary>
        internal static TPData2016SR2 Loaded(string file)
        {
            var tp = new TPData2016SR2();
            Api.IApplication app = new TruePlanning162();
            Set(tp, "myApp", app);
            Api.Project project = app.OpenProject(file, Type.Missing, Type.Missing);
            Set(tp, "myProj", project);
            project.Calculate();
            return tp;
        }

        /// <summary>ProPricer import: RunProPricer's steps on the loaded project, its files beside workbook.</summary>
        internal static void ProPricerImport(TpToAceit converter, string file, string folder)
        {
            TPData2016SR2 tp = Loaded(file);
            Call(converter, "BuildResourceXMLForPP", tp, System.IO.Path.Combine(folder, "resList.xml"));
            Call(converter, "BuildBurdenRateFileForPP", tp, System.IO.Path.Combine(folder, "burTest.bur"), 15);
            Call(converter, "BuildResourceRateDataFile", tp, System.IO.Path.Combine(folder, "ddrTest.ddr"), 15, "1/1/2016");
            object attributes = Call(converter, "GetProjectAttributes", tp);
            string copy = (string)Call(converter, "getTempTPFileName");
            tp.CalcAndSaveAs(copy);
            Call(converter, "BuildTskFile", attributes, copy, System.IO.Path.Combine(folder, "tskFile.tsk"), System.IO.Path.Combine(folder, "resData.csv"));
            System.IO.File.Delete(copy);
        }

        /// <summary>Add Attribute: CreateAttribute in the application handed in.</summary>
        internal static void AddAttribute(string file, string name)
        {
            var tp = new TPData2016SR2();
            Set(tp, "myApp", (Api.IApplication)new TruePlanning162());
            Call(tp, "CreateAttributeInApp", file, name);
        }

        /// <summary>The resource-loaded report from the activity/resource view read in the application handed in.</summary>
        internal static void ResourceLoadedReport(TpToAceit converter, string file, string workbook)
        {
            object grid = Call(new TPData2016SR2(), "GetActResData", (Api.IApplication)new TruePlanning162(), file);
            Call(converter, "GenResoureLoadedReportFancy", grid, workbook);
        }

        /// <summary>The BOE report: GenBOEReport's steps on the loaded project, its files beside workbook.</summary>
        internal static void BoeReport(TpToAceit converter, string file, string workbook)
        {
            TPData2016SR2 tp = Loaded(file);
            object attributes = Call(converter, "GetProjectAttributes", tp);
            string copy = (string)Call(converter, "getTempTPFileName");
            tp.CalcAndSaveAs(copy);
            var acts = (List<TPBOEAct>)Call(converter, "BuildBOEData", attributes, copy);
            System.IO.File.Delete(copy);
            Set(tp, "myApp", (Api.IApplication)new TruePlanning162());
            var status = new GenStatus();
            Call(tp, "GetInputNoteDescriptionDataFromApp", file, acts, status);
            Call(converter, "WriteBOEReport", acts, workbook, status);
        }

        /// <summary>
        /// The SRR export to TruePlanning 16.2: GetSrrData's steps behind MessageFilter.Register in
        /// Excel's stand-in, the bridge's project in the application handed in, then the two
        /// workbooks. A bridge given (one that makes its application with "new Application()")
        /// makes the project instead.
        /// </summary>
        internal static void SrrExport(string srr, string output, ITruePlanningBridge tpBridge = null)
        {
            var bridge = new SrrDataBridge();
            Set(bridge, "myMsg", new CalmeBexGenMsg());
            var xlApp = new Excel.Application();
            Excel.Workbook source = xlApp.Workbooks.Open(srr, false, true);
            var caps = (SortedDictionary<string, Capability>)Call(bridge, "GetCapabilitiesData2", source);
            Call(bridge, "GetCrossCapabilityData2", caps, source);
            foreach (Excel.Worksheet sheet in source.Sheets)
                if (sheet.Name == "Build Report") sheet.Select(Type.Missing);
            object[] acts = { source, null, null, null };
            Call(bridge, "GetHourData", acts);
            Call(bridge, "CalculateResourceTimeValues", caps, acts[1], acts[2], acts[3]);
            Call(bridge, "CalculateTotalCodeCounts", caps);
            object config = Call(bridge, "GetConfigurationData", source);
            object calData = tpBridge != null
                ? tpBridge.CreateTPProjectForCap(System.IO.Path.GetDirectoryName(output), System.IO.Path.GetFileNameWithoutExtension(srr), ref caps,
                    (SortedDictionary<string, SortedDictionary<string, object>>)config, new SrrCalibrationEngine(), (List<SrrTPActivity>)acts[1])
                : Call(new TP2016SR2Bridge(), "CreateTPProjectForCap", (Api.Application)new TruePlanning162(), System.IO.Path.GetDirectoryName(output),
                    System.IO.Path.GetFileNameWithoutExtension(srr), caps, config, new SrrCalibrationEngine(), acts[1]);
            Call(bridge, "WriteSrrWorkbooks", caps, acts[1], acts[2], acts[3], calData, output, xlApp, source);
        }

        /// <summary>
        /// The Space Mission report of a project in the database: ProduceSpaceMissionReport's rows,
        /// then its Excel step in Excel's stand-in. Returns the file it saved.
        /// </summary>
        internal static string SpaceMissionReport(CalmeBexGenMsg msg, string project, string owner, string workbook)
        {
            var sm = new SMReport(msg);
            object rows = Call(sm, "GetReportData", project, owner);
            object[] excel = { new Microsoft.Office.Interop.Excel.Application(), rows, workbook, null };
            return (string)Call(sm, "ProcessExcelData", excel);
        }
    }
}
