// Start of the S3 stand-in (see S3Server.cs): S3Server.exe ROOT-FOLDER PORT [BUCKET...]
using System;
using System.Threading;

namespace S3Server
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: S3Server.exe ROOT-FOLDER PORT [BUCKET...]");
                return 2;
            }
            string[] buckets = new string[args.Length - 2];
            Array.Copy(args, 2, buckets, 0, buckets.Length);
            using (S3Server server = new S3Server(args[0], int.Parse(args[1]), buckets))
            {
                Console.WriteLine("S3 stand-in serving " + args[0] + " on " + server.ServiceUrl);
                new ManualResetEvent(false).WaitOne();
            }
            return 0;
        }
    }
}
