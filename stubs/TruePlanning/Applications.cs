// Stand-in for the TruePlanning application's coclasses: one class per API version, named by
// that version's Application interface (CoClass), each handing its calls to a StandInApplication.
using System.Runtime.InteropServices;

namespace TruePlanningStandIn
{
    /// <summary>
    /// The TruePlanning 14.2 application.
    /// </summary>
    [Guid("2B763B2C-9F4C-4A65-8F47-338CB685D759")]
    public class TruePlanning142 : TruePlanningApi_14_2.Application, IStandInApplication
    {
        public StandInApplication Inner { get; } = new StandInApplication();

        private TruePlanningApi_14_2.IApplication App { get { return StandInProxy.Wrap<TruePlanningApi_14_2.IApplication>(Inner); } }

        TruePlanningApi_14_2.Connections TruePlanningApi_14_2.IApplication.Connections { get { return App.Connections; } }
        TruePlanningApi_14_2.GlobalEscalations TruePlanningApi_14_2.IApplication.GlobalEscalations { get { return App.GlobalEscalations; } }
        TruePlanningApi_14_2.Countries TruePlanningApi_14_2.IApplication.Countries { get { return App.Countries; } }
        TruePlanningApi_14_2.CostObjectDefinitions TruePlanningApi_14_2.IApplication.CostObjectDefinitions { get { return App.CostObjectDefinitions; } }
        TruePlanningApi_14_2.Project TruePlanningApi_14_2.IApplication.NewProject(string Name, TruePlanningApi_14_2.Country Country, TruePlanningApi_14_2.GlobalEscalation GlobalEscalation, object connString, int PPPYear) { return App.NewProject(Name, Country, GlobalEscalation, connString, PPPYear); }
        TruePlanningApi_14_2.Project TruePlanningApi_14_2.IApplication.OpenProject(string filePath, object OwnerName, object connString) { return App.OpenProject(filePath, OwnerName, connString); }
        TruePlanningApi_14_2.GridOptions TruePlanningApi_14_2.IApplication.NewGridOptions(string GridType) { return App.NewGridOptions(GridType); }
        void TruePlanningApi_14_2.IApplication.GetGridOptions(TruePlanningApi_14_2.GridOptions GridOptions) { App.GetGridOptions(GridOptions); }
        TruePlanningApi_14_2.DataSet TruePlanningApi_14_2.IApplication.GetDataSet(TruePlanningApi_14_2.GridOptions GridOptions) { return App.GetDataSet(GridOptions); }
        void TruePlanningApi_14_2.IApplication.CloseApplication() { App.CloseApplication(); }
        TruePlanningApi_14_2.Session TruePlanningApi_14_2.IApplication.Login(TruePlanningApi_14_2.Connection connection) { return App.Login(connection); }
    }

    /// <summary>
    /// The TruePlanning 16.0 application.
    /// </summary>
    [Guid("A193BE8F-6B11-4F5D-BF86-9F220AB9805A")]
    public class TruePlanning160 : TruePlanningApi_16_0.Application, IStandInApplication
    {
        public StandInApplication Inner { get; } = new StandInApplication();

        private TruePlanningApi_16_0.IApplication App { get { return StandInProxy.Wrap<TruePlanningApi_16_0.IApplication>(Inner); } }

        TruePlanningApi_16_0.Connections TruePlanningApi_16_0.IApplication.Connections { get { return App.Connections; } }
        TruePlanningApi_16_0.GlobalEscalations TruePlanningApi_16_0.IApplication.GlobalEscalations { get { return App.GlobalEscalations; } }
        TruePlanningApi_16_0.Countries TruePlanningApi_16_0.IApplication.Countries { get { return App.Countries; } }
        TruePlanningApi_16_0.CostObjectDefinitions TruePlanningApi_16_0.IApplication.CostObjectDefinitions { get { return App.CostObjectDefinitions; } }
        TruePlanningApi_16_0.ActivityTypes TruePlanningApi_16_0.IApplication.ActivityTypes { get { return App.ActivityTypes; } }
        TruePlanningApi_16_0.Project TruePlanningApi_16_0.IApplication.NewProject(string Name, TruePlanningApi_16_0.Country Country, TruePlanningApi_16_0.GlobalEscalation GlobalEscalation, object connString, int PPPYear) { return App.NewProject(Name, Country, GlobalEscalation, connString, PPPYear); }
        TruePlanningApi_16_0.Project TruePlanningApi_16_0.IApplication.OpenProject(string filePath, object OwnerName, object connString) { return App.OpenProject(filePath, OwnerName, connString); }
        TruePlanningApi_16_0.GridOptions TruePlanningApi_16_0.IApplication.NewGridOptions(string GridType) { return App.NewGridOptions(GridType); }
        void TruePlanningApi_16_0.IApplication.GetGridOptions(TruePlanningApi_16_0.GridOptions GridOptions) { App.GetGridOptions(GridOptions); }
        TruePlanningApi_16_0.DataSet TruePlanningApi_16_0.IApplication.GetDataSet(TruePlanningApi_16_0.GridOptions GridOptions) { return App.GetDataSet(GridOptions); }
        void TruePlanningApi_16_0.IApplication.CloseApplication() { App.CloseApplication(); }
        TruePlanningApi_16_0.Session TruePlanningApi_16_0.IApplication.Login(TruePlanningApi_16_0.Connection connection) { return App.Login(connection); }
    }

    /// <summary>
    /// The TruePlanning 16.1 application.
    /// </summary>
    public class TruePlanning161 : TruePlanningApi_16_1.Application, IStandInApplication
    {
        public StandInApplication Inner { get; } = new StandInApplication();

        private TruePlanningApi_16_1.IApplication App { get { return StandInProxy.Wrap<TruePlanningApi_16_1.IApplication>(Inner); } }

        TruePlanningApi_16_1.Connections TruePlanningApi_16_1.IApplication.Connections { get { return App.Connections; } }
        TruePlanningApi_16_1.GlobalEscalations TruePlanningApi_16_1.IApplication.GlobalEscalations { get { return App.GlobalEscalations; } }
        TruePlanningApi_16_1.Countries TruePlanningApi_16_1.IApplication.Countries { get { return App.Countries; } }
        TruePlanningApi_16_1.CostObjectDefinitions TruePlanningApi_16_1.IApplication.CostObjectDefinitions { get { return App.CostObjectDefinitions; } }
        TruePlanningApi_16_1.ActivityTypes TruePlanningApi_16_1.IApplication.ActivityTypes { get { return App.ActivityTypes; } }
        TruePlanningApi_16_1.Project TruePlanningApi_16_1.IApplication.NewProject(string Name, TruePlanningApi_16_1.Country Country, TruePlanningApi_16_1.GlobalEscalation GlobalEscalation, object connString, int PPPYear) { return App.NewProject(Name, Country, GlobalEscalation, connString, PPPYear); }
        TruePlanningApi_16_1.Project TruePlanningApi_16_1.IApplication.OpenProject(string filePath, object OwnerName, object connString) { return App.OpenProject(filePath, OwnerName, connString); }
        TruePlanningApi_16_1.GridOptions TruePlanningApi_16_1.IApplication.NewGridOptions(string GridType) { return App.NewGridOptions(GridType); }
        void TruePlanningApi_16_1.IApplication.GetGridOptions(TruePlanningApi_16_1.GridOptions GridOptions) { App.GetGridOptions(GridOptions); }
        TruePlanningApi_16_1.DataSet TruePlanningApi_16_1.IApplication.GetDataSet(TruePlanningApi_16_1.GridOptions GridOptions) { return App.GetDataSet(GridOptions); }
        void TruePlanningApi_16_1.IApplication.CloseApplication() { App.CloseApplication(); }
        TruePlanningApi_16_1.Session TruePlanningApi_16_1.IApplication.Login(object connection) { return App.Login(connection); }
    }

    /// <summary>
    /// The TruePlanning 16.2 application.
    /// </summary>
    [Guid("975FB53E-09B1-46AF-9102-2665275F1BAC")]
    public class TruePlanning162 : TruePlanningApi_16_2.Application, IStandInApplication
    {
        public StandInApplication Inner { get; } = new StandInApplication();

        private TruePlanningApi_16_2.IApplication App { get { return StandInProxy.Wrap<TruePlanningApi_16_2.IApplication>(Inner); } }

        TruePlanningApi_16_2.Projects TruePlanningApi_16_2.IApplication.Projects { get { return App.Projects; } }
        TruePlanningApi_16_2.Connections TruePlanningApi_16_2.IApplication.Connections { get { return App.Connections; } }
        TruePlanningApi_16_2.GlobalEscalations TruePlanningApi_16_2.IApplication.GlobalEscalations { get { return App.GlobalEscalations; } }
        TruePlanningApi_16_2.Countries TruePlanningApi_16_2.IApplication.Countries { get { return App.Countries; } }
        TruePlanningApi_16_2.CostObjectDefinitions TruePlanningApi_16_2.IApplication.CostObjectDefinitions { get { return App.CostObjectDefinitions; } }
        TruePlanningApi_16_2.ActivityTypes TruePlanningApi_16_2.IApplication.ActivityTypes { get { return App.ActivityTypes; } }
        TruePlanningApi_16_2.Project TruePlanningApi_16_2.IApplication.NewProject(string Name, TruePlanningApi_16_2.Country Country, TruePlanningApi_16_2.GlobalEscalation GlobalEscalation, object connString, int PPPYear) { return App.NewProject(Name, Country, GlobalEscalation, connString, PPPYear); }
        TruePlanningApi_16_2.Project TruePlanningApi_16_2.IApplication.OpenProject(string filePath, object OwnerName, object connString) { return App.OpenProject(filePath, OwnerName, connString); }
        TruePlanningApi_16_2.GridOptions TruePlanningApi_16_2.IApplication.NewGridOptions(string GridType) { return App.NewGridOptions(GridType); }
        void TruePlanningApi_16_2.IApplication.GetGridOptions(TruePlanningApi_16_2.GridOptions GridOptions) { App.GetGridOptions(GridOptions); }
        TruePlanningApi_16_2.DataSet TruePlanningApi_16_2.IApplication.GetDataSet(TruePlanningApi_16_2.GridOptions GridOptions) { return App.GetDataSet(GridOptions); }
        void TruePlanningApi_16_2.IApplication.CloseApplication() { App.CloseApplication(); }
        TruePlanningApi_16_2.Session TruePlanningApi_16_2.IApplication.Login(object connection) { return App.Login(connection); }
        void TruePlanningApi_16_2.IApplication.CreateDataSet(TruePlanningApi_16_2.GridOptions GridOptions, object Grid) { App.CreateDataSet(GridOptions, Grid); }
        TruePlanningApi_16_2.DataSet TruePlanningApi_16_2.IApplication.RunBatchCalibrations(string filePath, string inputName, string targetName, string costObjectName, double tolerance, int iterations, System.DateTime start, System.DateTime end) { return App.RunBatchCalibrations(filePath, inputName, targetName, costObjectName, tolerance, iterations, start, end); }
    }

}
