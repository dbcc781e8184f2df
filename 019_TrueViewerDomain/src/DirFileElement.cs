using System.Collections.Generic;

namespace TrueViewerDomain
{
    /// <summary>
    /// One project file found in the database: its folder, name without extension, and extension,
    /// with the search-hit rows to highlight in it. Two elements naming the same file are equal.
    /// </summary>
    public class DirFileElement
    {
        public string Path { get; set; }
        public string FileName { get; set; }
        public string Extension { get; set; }
        public List<int> rowsToHighlight { get; set; }

        public DirFileElement()
        {
            rowsToHighlight = new List<int>();
        }

        public void AddRowToHighlight(int row)
        {
            if (!rowsToHighlight.Contains(row))
            {
                rowsToHighlight.Add(row);
            }
        }

        public string GetFullPath()
        {
            return System.IO.Path.Combine(Path, FileName) + Extension;
        }

        public override bool Equals(object obj)
        {
            DirFileElement other = obj as DirFileElement;
            return other != null && other.Path == Path && other.FileName == FileName && other.Extension == Extension;
        }

        public override int GetHashCode()
        {
            return (Path + "|" + FileName + "|" + Extension).GetHashCode();
        }
    }
}
