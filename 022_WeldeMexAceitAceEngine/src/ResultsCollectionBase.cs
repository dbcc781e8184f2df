/*
 * Holds one protected native ResultsHandle pointer, m_InternalRef, for subclasses such as
 * ResultsCollection.
 */
namespace WeldeMex.Aceit.AceEngine
{
    public class ResultsCollectionBase
    {
        protected unsafe ResultsHandle* m_InternalRef;
    }
}
