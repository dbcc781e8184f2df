/*
 * Carries a column's name, its CLR type and a list of its distinct values.
 */
using System;
using System.Collections.Generic;

namespace ValvoVex.Model
{
    public class TableColumnInfo
    {
        public string Name { get; set; }
        public Type Type { get; set; }
        public List<object> DistinctValues { get; set; }
    }
}
