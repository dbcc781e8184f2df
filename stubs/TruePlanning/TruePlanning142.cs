namespace TruePlanningStandIn { public class TruePlanning142 {} }
