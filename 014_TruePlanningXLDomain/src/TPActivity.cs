/*
 * Holds an activity's name and its resources; the list starts empty, so a new instance accepts
 * additions at once.
 */
using System.Collections.Generic;

namespace TruePlanningXLDomain
{
    public class TPActivity
    {
        public TPActivity()
        {
            ResList = new List<TPResource>();
        }
        public string Name { get; set; }
        public List<TPResource> ResList { get; set; }
    }
}
