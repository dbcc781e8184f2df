namespace GalvaNo
{
    /// <summary>
    /// The last message the control sent back to its host, with the path and template it names.
    /// </summary>
    public class MasterControlMessage
    {
        public int Message { get; set; }
        public int Param { get; set; }
        public string Path { get; set; }
        public Template Template { get; set; }

        public MasterControlMessage()
        {
            Message = DotNetMessage.DOTNETMESSAGE_NONE;
        }
    }
}
