/*
 * Holds one protected native SessionFormatHandle pointer, m_InternalRef, for subclasses such as
 * SessionFormat.
 */
namespace WeldeMex.Aceit.AceEngine
{
    public class SessionFormatBase
    {
        protected unsafe SessionFormatHandle* m_InternalRef;
    }
}
