using System;
using System.IO;

namespace Program.Tests.GalvaNo
{
    /// <summary>
    /// One S3 stand-in server for the test run, on a free port of 127.0.0.1, which every cloud
    /// drive of the tests reaches through the ALDAVIO_CLOUD_SERVICE_URL setting.
    /// </summary>
    public static class S3StandIn
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "s3-standin-" + Guid.NewGuid().ToString("N"));
        private static readonly S3Server.S3Server Server = new S3Server.S3Server(Root, S3Server.S3Server.FreePort(), "clouddrive", "ustemplates");

        static S3StandIn()
        {
            Environment.SetEnvironmentVariable("ALDAVIO_CLOUD_SERVICE_URL", Server.ServiceUrl);
        }

        /// <summary>
        /// The folder that holds a bucket's objects, to lay objects in or look at.
        /// </summary>
        public static string Bucket(string name)
        {
            return Path.Combine(Root, name);
        }
    }
}
