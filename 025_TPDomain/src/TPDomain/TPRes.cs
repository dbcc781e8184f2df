/*
 * Pairs a name and type with values keyed by string and kept sorted by key; the list instance
 * never changes.
 */
using System;
using System.Collections.Generic;

namespace TPDomain
{
    public class TPRes
    {
        public string Name { get; set; }
        public string Type { get; set; }

        public SortedList<string, double> Data { get; private set; }

        public TPRes()
        {
            Data = new SortedList<String, double>();
        }

    }
}
