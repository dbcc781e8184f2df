namespace TruePlanningStandIn { public class TruePlanning161 {} }
