/*
 * Holds one protected native RiskSpecHandle pointer, m_InternalRef, for subclasses such as
 * RiskSpecificationCollection.
 */
namespace WeldeMex.Aceit.AceEngine
{
    public class RiskSpecificationCollectionBase
    {
        protected unsafe RiskSpecHandle* m_InternalRef;
    }
}
