// Stand-in for the TruePlanning application object (all versions): connections, the catalog,
// opening and making projects, and the grid views ("data engines") read by name.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public partial class StandInApplication
    {
        public Items<Connection> Connections { get; } = new Items<Connection>(new[] { new Connection { Name = "Local" } });
        public Items<Escalation> GlobalEscalations { get; } = new Items<Escalation>(Catalog.GlobalEscalations);
        public Items<Country> Countries { get; } = new Items<Country>(Catalog.Countries);
        public Items<CostObjectDefinition> CostObjectDefinitions { get { return Catalog.Definitions; } }
        public ProjectList Projects { get; }
        public Items<ActivityType> ActivityTypes { get; } = new Items<ActivityType>(new[] { "Development", "Production", "OperationAndSupport" }.Select(n => new ActivityType { Name = n }));

        public StandInApplication()
        {
            Projects = new ProjectList(this);
        }

        /// <summary>
        /// Session of the 14.2 API: the same application, logged in to one connection.
        /// </summary>
        public StandInApplication Login(object connection) { return this; }
        public void Logout() { }

        public Project NewProject(string name, object country, object globalEscalation, object connString = null, object pppYear = null)
        {
            Project p = new Project(name, country as Country, globalEscalation as Escalation);
            Projects.List.Add(p);
            return p;
        }

        public Project OpenProject(string filePath, object ownerName = null, object connString = null)
        {
            Project p = ProjectFile.Read(filePath);
            Projects.List.Add(p);
            return p;
        }

        public GridOptions NewGridOptions(string gridType) { return new GridOptions { GridType = gridType }; }
        public void GetGridOptions(GridOptions options) { }
        public DataSet GetDataSet(GridOptions options) { return Grids.Make(this, options); }
        public void CreateDataSet(GridOptions options, object grid) { Projects.List.Add(ColumnGrids.NewProject((object[,])grid)); }
        public void CloseApplication() { Projects.List.Clear(); }
    }

    /// <summary>
    /// The projects of the session: those open, and those saved in the project database (a
    /// folder of .tpprj files, set by the TRUEPLANNING_DATABASE environment variable). New makes
    /// one, Import opens a file.
    /// </summary>
    public class ProjectList : Items<Project>
    {
        private readonly StandInApplication app;

        public ProjectList(StandInApplication app) : base(null, null)
        {
            this.app = app;
        }

        public static string Database
        {
            get
            {
                return Environment.GetEnvironmentVariable("TRUEPLANNING_DATABASE")
                    ?? System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TruePlanning", "Projects");
            }
        }

        protected override void Refresh()
        {
            if (!System.IO.Directory.Exists(Database)) return;
            foreach (string file in System.IO.Directory.GetFiles(Database, "*.tpprj"))
            {
                if (!List.Any(p => string.Equals(p.FilePath, file, StringComparison.OrdinalIgnoreCase) || p.Id == System.IO.Path.GetFileNameWithoutExtension(file)))
                {
                    List.Add(ProjectFile.Read(file));
                }
            }
        }

        public new Project New(string name, object country = null, object globalEscalation = null, object unused = null)
        {
            return app.NewProject(name, country, globalEscalation);
        }

        public Project Import(string filePath) { return app.OpenProject(filePath); }
    }

    public class GridOptions
    {
        public string GridType { get; set; }
        public readonly Dictionary<string, string> Features = new Dictionary<string, string>();
        public readonly Dictionary<string, object> Lists = new Dictionary<string, object>();

        public void SetFeatureValue(string featureName, string value) { Features[featureName] = value; }
        public void SetFeatureList(string featureName, object value) { Lists[featureName] = value; }

        public string Feature(string name)
        {
            string value;
            return Features.TryGetValue(name, out value) ? value : null;
        }
    }

    /// <summary>
    /// One grid of a view: its column headers, row labels, and cells, handed out as the
    /// descriptors (one row per column or row, the name first) and (row, column, value) triples
    /// the callers unpack; SetGrid writes cells back through the view's setter.
    /// </summary>
    public partial class DataSet
    {
        public string[] Columns;
        public List<object[]> Rows = new List<object[]>();
        public Action<int, string, object> Setter;

        public int GetRowCount(int grid) { return Grid(grid).Rows.Count; }
        public int GetDataGridCount() { return 1 + More.Count; }
        public void ClearData() { }

        /// <summary>
        /// A row per column: its name, its index and its data type (Text or Number).
        /// </summary>
        public object GetColumnDescriptor(int grid)
        {
            if (grid != 0) return Grid(grid).GetColumnDescriptor(0);
            object[,] d = new object[Columns.Length, 3];
            for (int i = 0; i < Columns.Length; i++) { d[i, 0] = Columns[i]; d[i, 1] = i; d[i, 2] = Rows.Select(r => r[i]).FirstOrDefault(v => v != null) is string ? "Text" : "Number"; }
            return d;
        }

        public object GetRowDescriptor(int grid)
        {
            if (grid != 0) return Grid(grid).GetRowDescriptor(0);
            object[,] d = new object[Rows.Count, 2];
            for (int i = 0; i < Rows.Count; i++) { d[i, 0] = Rows[i].FirstOrDefault(); d[i, 1] = i; }
            return d;
        }

        public object GetGrid(int grid)
        {
            if (grid != 0) return Grid(grid).GetGrid(0);
            var cells = Rows.SelectMany((row, r) => row.Select((v, c) => new { r, c, v })).Where(x => x.v != null).ToList();
            object[,] g = new object[cells.Count, 3];
            for (int i = 0; i < cells.Count; i++) { g[i, 0] = cells[i].r; g[i, 1] = cells[i].c; g[i, 2] = cells[i].v; }
            return g;
        }

        /// <summary>
        /// Writes a grid given as (row, column, value) triples (empty entries skipped), or as a table of rows.
        /// </summary>
        public void SetGrid(int grid, object options, object values)
        {
            object[,] v = (object[,])values;
            bool triples = v.GetLength(1) == 3;
            for (int i = 0; i < v.GetLength(0); i++)
            {
                if (triples)
                {
                    if (v[i, 0] != null) Setter?.Invoke(Convert.ToInt32(v[i, 0]), Columns[Convert.ToInt32(v[i, 1])], v[i, 2]);
                    continue;
                }
                for (int c = 0; c < v.GetLength(1) && c < Columns.Length; c++)
                {
                    if (v[i, c] != null) Setter?.Invoke(i, Columns[c], v[i, c]);
                }
            }
        }
    }
}
