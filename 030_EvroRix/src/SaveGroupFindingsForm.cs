namespace EvroRix
{
    /// <summary>
    /// The group findings form is SaveFindingsForm (its designer names it SaveGroupFindingsForm):
    /// findings created per group of the chosen columns.
    /// </summary>
    public class SaveGroupFindingsForm : SaveFindingsForm
    {
    }
}
