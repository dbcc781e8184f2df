/*
 * Holds an empty connection string and overrides nothing from DBEngineBase, so it can only be
 * subclassed.
 */
using ValvoVex.Engine.Base;
using ValvoVex.Model;

namespace ValvoVex.Engine.MongoDB
{
    public abstract class MongoDBEngine : DBEngineBase
    {
        string _connectionString;
        public MongoDBEngine()
        {
            _connectionString = string.Empty;
        }
    }
}
