namespace TruePlanningStandIn { public class TruePlanning162 {} }
