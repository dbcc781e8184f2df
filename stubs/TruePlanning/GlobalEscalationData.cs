// Stand-in for the TruePlanning application's global escalation data engine: the application's
// escalation sets as rows (name, country, year of economics, start of fiscal year), written back
// through SetGrid: a row after the last adds a set, a name made empty removes it. The sets are
// kept in the catalog's list, so applications made later start with them, as TruePlanning keeps
// them in its database.
using System;
using System.Linq;

namespace TruePlanningStandIn
{
    public static class GlobalEscalationData
    {
        public const string View = "CGlobalEscalationDataEngine";

        /// <summary>The application's escalation sets, a row a set; the view CGlobalEscalationView shows them so, read-only.</summary>
        public static DataSet Sets(StandInApplication app)
        {
            DataSet d = new DataSet { Columns = new[] { "Name", "Country", "Year Of Economics", "Start Of Fiscal Year" } };
            foreach (Escalation e in app.GlobalEscalations.List)
                d.Rows.Add(new object[] { e.Name, e.Country.Name, e.YearOfEconomics, e.StartOfFiscalYear });
            return d;
        }

        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            DataSet d = Sets(app);
            d.Setter = (row, column, value) =>
            {
                if (row == app.GlobalEscalations.List.Count)
                {
                    Escalation added = new Escalation { Name = Convert.ToString(value), Country = Catalog.Countries[0], YearOfEconomics = DateTime.Today.Year, StartOfFiscalYear = 10 };
                    app.GlobalEscalations.List.Add(added);
                    Catalog.GlobalEscalations.Add(added);
                }
                Escalation e = app.GlobalEscalations.List[row];
                if (column == "Name" && string.IsNullOrEmpty(Convert.ToString(value)))
                {
                    app.GlobalEscalations.List.Remove(e);
                    Catalog.GlobalEscalations.Remove(e);
                }
                else if (column == "Name") e.Name = Convert.ToString(value);
                else if (column == "Country") e.Country = Catalog.Countries.FirstOrDefault(c => c.Name == Convert.ToString(value)) ?? throw new ArgumentException("No country " + value);
                else if (column == "Year Of Economics") e.YearOfEconomics = Convert.ToInt32(value);
                else if (column == "Start Of Fiscal Year") e.StartOfFiscalYear = Convert.ToInt32(value);
            };
            return d;
        }
    }
}
