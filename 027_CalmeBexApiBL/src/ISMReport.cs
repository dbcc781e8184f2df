/*
 * Contract that writes a named report file and lists projects as a DataTable.
 */
using System.Data;
namespace CalmeBexApiBL
{
    public interface ISMReport
    {
        void ProduceSpaceMissionReport(string outFileName, string projectName, string ownerName);

        DataTable GetProjectList();
    }
}
