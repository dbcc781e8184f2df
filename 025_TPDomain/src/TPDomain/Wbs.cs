/*
 * Keeps a named list of ids and a parallel list of descriptions.
 */
using System.Collections.Generic;

namespace TPDomain
{
    public class Wbs
    {
        public string Name { get; set; }
        public List<string> Ids { get; set; }
        public List<string> Desc { get; set; }

        public Wbs()
        {
            Ids = new List<string>();
            Desc = new List<string>();
        }

        /// <summary>
        /// Appends to both lists together, so Ids[i] and Desc[i] stay a pair.
        /// </summary>
        public void AddElement(string inId, string inDesc)
        {
            Ids.Add(inId);
            Desc.Add(inDesc);
        }
    }
}
