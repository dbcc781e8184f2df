// Stand-in for the TruePlanning application's favourite (stored) reports: CReportsView makes the
// one that Name names for a cost object (ProjectElementToken, the project's first when none) of
// the project that projectToken names: the calculated hours and cost of that cost object and
// those below it, summed by the favourite's grouping.
using System;
using System.Collections.Generic;
using System.Linq;

namespace TruePlanningStandIn
{
    public static class Reports
    {
        public const string View = "CReportsView";

        /// <summary>The favourites: name, the title of the grouping column, and what groups.</summary>
        private static readonly List<Tuple<string, string, Func<Activity, Resource, string>>> Favorites = new List<Tuple<string, string, Func<Activity, Resource, string>>>
        {
            Tuple.Create("Cost by Activity", "Activity", (Func<Activity, Resource, string>)((a, r) => a.Name)),
            Tuple.Create("Cost by Resource", "Resource", (Func<Activity, Resource, string>)((a, r) => r.Name)),
        };

        public static DataSet Make(StandInApplication app, GridOptions options)
        {
            var favorite = Favorites.FirstOrDefault(f => f.Item1 == options.Feature("Name"));
            if (favorite == null) throw new ArgumentException("No favorite report " + options.Feature("Name"));
            Project p = app.Projects.ItemById(options.Feature("projectToken") ?? options.Feature("ProjectToken"));
            if (p == null) throw new InvalidOperationException("No project is open for the report " + favorite.Item1);
            CostObject top = p.CostObjects.List.FirstOrDefault(c => c.Id == options.Feature("ProjectElementToken")) ?? p.CostObjects.List[0];
            DataSet d = new DataSet { Columns = new[] { favorite.Item2, "Labor Hours", "Cost" } };
            var rows = Below(top).SelectMany(c => c.Activities.List).SelectMany(a => a.Resources.List.Select(r => new { Key = favorite.Item3(a, r), r.LaborRequirement, r.EstimatedCost }));
            d.Rows.AddRange(rows.GroupBy(r => r.Key).Select(g => new object[] { g.Key, g.Sum(r => r.LaborRequirement), g.Sum(r => r.EstimatedCost) }));
            return d;
        }

        private static IEnumerable<CostObject> Below(CostObject c)
        {
            return new[] { c }.Concat(c.Children.SelectMany(Below));
        }
    }
}
