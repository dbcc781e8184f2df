namespace TruePlanningStandIn { public class TruePlanning160 {} }
