using System;
using System.Collections.Generic;
using System.Linq;

namespace TrueViewerDomain
{
    public class PbsElement
    {
        public Guid Id { get; set; }
        public Guid UniqueId { get; set;  }
        public string Name { get; set; }
        public int Order { get; set; }
        public int Indent { get; set; }
        public string DefinitionName { get; set; }
        public string InternalName { get; set; }
        public double EstimatedCost { get; set; }
        public double EstimatedCostLabor { get; set; }
        public double LaborRequirement { get; set; }
        public string Note { get; set; }
        public bool isParent { get; set; }
        public List<string> tags { get; set; }
        public bool Highlight { get; set; }
        public string Version { get; set; }

        public PbsElement()
        {
            tags = new List<string>();
            Highlight = false;
        }

        /// <summary>
        /// Appends the upper-cased words of Note, then of Name, without clearing earlier tags, so
        /// each call adds them again; CleanUpForDB escapes their ticks. Runs of spaces give empty
        /// tags: Note " pipe rock's" yields "", "PIPE", "ROCK'S".
        /// </summary>
        public void FillTagsFromNotes()
        {
            if (!string.IsNullOrEmpty(Note))
            {
                string[] split = Note.Split(' ');
                for (int i = 0; i < split.Length; i++)
                {
                    string temp = split[i].ToUpper();
                    tags.Add(temp);
                }
            }

            // Use the Name for the tag seed
            if (!string.IsNullOrEmpty(Name))
            {
                string[] split = Name.Split(' ');
                for (int i = 0; i < split.Length; i++)
                {
                    string temp = split[i].ToUpper();
                    tags.Add(temp);
                }
            }
        }
            
        // Clean up for the DB: remove ticks "'" that would blow up the db insert
        public void CleanUpForDB()
        {
            // Each call doubles ticks again, so run it once per value.
            Name = FixNaughtDBChars(Name);
            Note = FixNaughtDBChars(Note);
            DefinitionName = FixNaughtDBChars(DefinitionName);
            if (tags != null)
            {
                for (int i = 0; i < tags.Count(); i++)
                {
                    tags[i] = FixNaughtDBChars(tags[i]);
                }
            }
        }

        // Calculate how long this element is converted into a string
        public int GetElementLenght()
        {
            // Null or empty fields count as zero. For example, Name "Pump" plus DefinitionName
            // "Excavation" gives 4 + 10 = 14.
            int retVal = 0;

            if (!string.IsNullOrEmpty(Name))
                retVal = retVal + Name.Length;
            if (!string.IsNullOrEmpty(DefinitionName))
                retVal = retVal + DefinitionName.Length;
            if (!string.IsNullOrEmpty(InternalName))
                retVal = retVal + InternalName.Length;
            if (!string.IsNullOrEmpty(Note))
                retVal = retVal + Note.Length;

            return retVal;
        }
        /// <summary>
        /// Null and empty pass through unchanged. Only the full Environment.NewLine sequence
        /// becomes a space, so on Windows a lone "\n" stays.
        /// </summary>
        private string FixNaughtDBChars(string inStr)
        {
            string retVal = inStr;

            if (string.IsNullOrEmpty(retVal) == false)
            {
                retVal = retVal.Replace("'", "''"); // one tick -> two ticks
                retVal = retVal.Replace(Environment.NewLine, " "); // newline -> space
            }
            return retVal;
        }
    }
}
