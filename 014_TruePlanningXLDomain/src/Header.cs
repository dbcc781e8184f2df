/*
 * Holds a pair of name and type strings, both freely settable.
 */
using System;

namespace TruePlanningXLDomain {
    public class Header {
        public string Name { get; set; }
        public string Type { get; set; }
        public Header() {
        }
    }
}
