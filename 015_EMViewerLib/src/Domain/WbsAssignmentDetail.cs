/*
 * Declares a class with only an empty constructor and no state or behaviour.
 */
namespace EMViewerLib.Domain
{
    public class WbsAssignmentDetail 
    {
        public WbsAssignmentDetail(){}
    }
}
