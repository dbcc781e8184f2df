namespace GalvaNo
{
    /// <summary>
    /// What a template search asks for: a category (or "All Categories") and keywords.
    /// </summary>
    public class Selection
    {
        public string Category { get; set; }
        public string Keywords { get; set; }

        public Selection(string category, string keywords)
        {
            Category = category ?? "";
            Keywords = keywords ?? "";
        }
    }
}
