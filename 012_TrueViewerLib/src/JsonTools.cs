using System;
using System.Collections.Generic;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace TrueViewerLib
{
    /// <summary>
    /// The JSON messages between the presentation layer and a bridge. Every message holds
    /// "Command" and "CmdData"; grid messages add "RowCnt" (rows of the grid), "TupleCnt" and
    /// "Grid", a list of [row, column, value] tuples, and may add "Headers", the column names.
    /// </summary>
    public static class JsonTools
    {
        /// <summary>
        /// The command and its data, in that order; a part the message lacks is left out.
        /// </summary>
        public static List<string> ProcessForCmdAndCmdData(string data)
        {
            JObject msg = JObject.Parse(data);
            List<string> ret = new List<string>();
            if (msg["Command"] != null)
            {
                ret.Add((string)msg["Command"]);
                if (msg["CmdData"] != null)
                {
                    ret.Add((string)msg["CmdData"]);
                }
            }
            return ret;
        }

        public static string GenerateSimpleJsonCmdString(string cmd, string cmdData)
        {
            return Message(cmd, cmdData).ToString(Formatting.None);
        }

        /// <summary>
        /// The first tupleCnt (row, column, value) tuples of values, for a grid of rowCnt rows.
        /// </summary>
        public static string GetJsonForSparseGrid(string cmd, string cmdData, object[,] values, int tupleCnt, int rowCnt)
        {
            JObject msg = Message(cmd, cmdData);
            msg["RowCnt"] = rowCnt;
            msg["TupleCnt"] = tupleCnt;
            msg["Grid"] = new JArray(Enumerable.Range(0, tupleCnt).Select(i => new JArray(values[i, 0], values[i, 1], values[i, 2])));
            return msg.ToString(Formatting.None);
        }

        /// <summary>
        /// As GetJsonForSparseGrid, with the column names (column 0 of the column descriptors).
        /// </summary>
        public static string GetJsonForSparseGridWithHeaders(string cmd, string cmdData, object[,] values, int tupleCnt, int rowCnt, object[,] columnHeaders)
        {
            JObject msg = JObject.Parse(GetJsonForSparseGrid(cmd, cmdData, values, tupleCnt, rowCnt));
            msg["Headers"] = Headers(columnHeaders, columnHeaders.GetLength(0));
            return msg.ToString(Formatting.None);
        }

        public static string GetJsonForHeaders(string cmd, string cmdData, object[,] columnHeaders, int headerCnt)
        {
            JObject msg = Message(cmd, cmdData);
            msg["Headers"] = Headers(columnHeaders, headerCnt);
            return msg.ToString(Formatting.None);
        }

        public static int GetTupleCntFromJson(string data)
        {
            return (int)JObject.Parse(data)["TupleCnt"];
        }

        /// <summary>
        /// The first tupleCnt tuples of the message's grid, one (row, column, value) a row.
        /// </summary>
        public static object[,] GetGridFromJson(string data, int tupleCnt)
        {
            JArray grid = (JArray)JObject.Parse(data)["Grid"];
            object[,] ret = new object[tupleCnt, 3];
            for (int i = 0; i < tupleCnt; i++)
            {
                ret[i, 0] = (int)grid[i][0];
                ret[i, 1] = (int)grid[i][1];
                ret[i, 2] = ((JValue)grid[i][2]).Value;
            }
            return ret;
        }

        private static JObject Message(string cmd, string cmdData)
        {
            return new JObject { ["Command"] = cmd, ["CmdData"] = cmdData };
        }

        private static JArray Headers(object[,] columnHeaders, int headerCnt)
        {
            return new JArray(Enumerable.Range(0, headerCnt).Select(i => Convert.ToString(columnHeaders[i, 0])));
        }
    }
}
