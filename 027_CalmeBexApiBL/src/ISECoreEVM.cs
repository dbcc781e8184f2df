/*
 * Contract that processes one target file into an output file, given a CalmeBexGenMsg.
 */
using LanviNia;

namespace CalmeBexApiBL
{
    public interface ISECoreEVM
    {
        void ProcessEVMFile(string targetFile, string outputFile, CalmeBexGenMsg msg);
    }
}
