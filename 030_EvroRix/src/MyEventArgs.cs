using System;
using System.Collections.Generic;
using System.Data;

namespace EvroRix
{
    /// <summary>
    /// What the workspace, the search trees and the charts hand each other: a finding content,
    /// filter conditions with the table a tree shows, the trend line types to show, or the axes
    /// of a clicked chart.
    /// </summary>
    public class MyDataStruct
    {
        public FindingContent FindingContent { get; set; }
        public GlobalDefinitions.FilterConditions FilterConditions { get; set; }
        public DataTable DataSource { get; set; }
        public Dictionary<Trendline.TrendLineType, bool> TrendlineShowDict { get; set; }
        public string XAxisName { get; set; }
        public string YAxisName { get; set; }
    }

    public class MyEventArgs : EventArgs
    {
        public MyEventArgs(MyDataStruct myDataStruct)
        {
            MyDataStruct = myDataStruct;
        }

        public MyDataStruct MyDataStruct { get; private set; }
    }
}
