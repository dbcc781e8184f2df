/*
 * Declares an internal contract that supplies a database connection string.
 */
namespace CalmeBexApiBL
{
    internal interface IDBConnector
    {
        string GetConnectionString();
    }
}
