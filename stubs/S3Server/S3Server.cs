// Stand-in for Amazon S3 (the cloud drive of AldaVio.Cloud), which can't be reached here: a small
// S3-compatible server on 127.0.0.1 for the AWS SDK client in path-style addressing. It keeps the
// objects of each bucket as files under a root folder (one folder a bucket) and their content type
// and x-amz-meta-* metadata beside them under .meta/, and answers: list the buckets and a bucket (ListBuckets, ListObjects),
// get, head, put and delete an object. Signatures are not checked.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace S3Server
{
    public class S3Server : IDisposable
    {
        private static readonly XNamespace S3 = "http://s3.amazonaws.com/doc/2006-03-01/";
        private readonly string _root;
        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;

        public string ServiceUrl { get; private set; }

        /// <summary>
        /// Serves the folders of root as buckets on the port, creating the named buckets.
        /// </summary>
        public S3Server(string root, int port, params string[] buckets)
        {
            _root = Path.GetFullPath(root);
            foreach (string bucket in buckets)
                Directory.CreateDirectory(Path.Combine(_root, bucket));
            ServiceUrl = "http://127.0.0.1:" + port + "/";
            _listener.Prefixes.Add(ServiceUrl);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true };
            _thread.Start();
        }

        public static int FreePort()
        {
            var probe = new System.Net.Sockets.TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public void Dispose()
        {
            _listener.Close();
        }

        private void Serve()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                try
                {
                    Handle(context.Request, context.Response);
                }
                catch (Exception ex)
                {
                    Error(context.Response, 500, "InternalError", ex.Message);
                }
                finally
                {
                    context.Response.Close();
                }
            }
        }

        private void Handle(HttpListenerRequest request, HttpListenerResponse response)
        {
            // Path style: /bucket or /bucket/key.
            string path = request.Url.AbsolutePath.TrimStart('/');
            int slash = path.IndexOf('/');
            string bucket = Uri.UnescapeDataString(slash < 0 ? path : path.Substring(0, slash));
            string key = slash < 0 ? "" : Uri.UnescapeDataString(path.Substring(slash + 1));

            if (bucket == "" && request.HttpMethod == "GET")
            {
                ListBuckets(response);
                return;
            }
            // S3 accepts any UTF-8 key, but here a key with a ".." segment is refused with 400.
            if (bucket == "" || bucket.StartsWith(".") || key.Split('/').Contains(".."))
            {
                Error(response, 400, "InvalidRequest", "Bad bucket or key.");
                return;
            }
            string bucketFolder = Path.Combine(_root, bucket);
            if (!Directory.Exists(bucketFolder))
            {
                Error(response, 404, "NoSuchBucket", "The specified bucket does not exist.");
                return;
            }
            // A PUT or DELETE on the bucket itself gets 405 here, where S3 would create or delete
            // the bucket.
            if (key == "")
            {
                if (request.HttpMethod == "GET")
                    List(request, response, bucket, bucketFolder);
                else
                    Error(response, 405, "MethodNotAllowed", "Only listing is served on a bucket.");
                return;
            }

            string file = Path.Combine(bucketFolder, key);
            string metaFile = Path.Combine(Path.Combine(_root, ".meta", bucket), key);
            switch (request.HttpMethod)
            {
                case "PUT":
                    Put(request, response, file, metaFile);
                    break;
                case "GET":
                case "HEAD":
                    Get(request, response, file, metaFile, key);
                    break;
                case "DELETE":
                    // Deleting a missing object succeeds, as on S3.
                    File.Delete(file);
                    File.Delete(metaFile);
                    response.StatusCode = 204;
                    break;
                // POST, which S3 uses for multipart uploads and multi-object delete, falls here
                // and gets 405.
                default:
                    Error(response, 405, "MethodNotAllowed", "Method not served.");
                    break;
            }
        }

        private void ListBuckets(HttpListenerResponse response)
        {
            // The answer has no Owner element, unlike S3's ListBuckets.
            Xml(response, 200, new XElement(S3 + "ListAllMyBucketsResult",
                new XElement(S3 + "Buckets", Directory.GetDirectories(_root)
                    .Where(d => !Path.GetFileName(d).StartsWith("."))
                    .Select(d => new XElement(S3 + "Bucket",
                        new XElement(S3 + "Name", Path.GetFileName(d)),
                        new XElement(S3 + "CreationDate", Directory.GetCreationTimeUtc(d).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")))))));
        }

        private void List(HttpListenerRequest request, HttpListenerResponse response, string bucket, string bucketFolder)
        {
            // Only prefix and encoding-type are read, so max-keys, marker and delimiter are
            // ignored. Every matching key comes back in one page with no CommonPrefixes, and a
            // list-type=2 request gets this same version-1 answer. S3 instead pages at 1000 keys
            // and groups keys by delimiter.
            string prefix = request.QueryString["prefix"] ?? "";
            bool urlEncoded = request.QueryString["encoding-type"] == "url";
            var contents = Directory.GetFiles(bucketFolder, "*", SearchOption.AllDirectories)
                .Select(f => new { File = f, Key = f.Substring(bucketFolder.Length + 1).Replace(Path.DirectorySeparatorChar, '/') })
                .Where(o => o.Key.StartsWith(prefix, StringComparison.Ordinal))
                .OrderBy(o => o.Key, StringComparer.Ordinal)
                .Select(o => new XElement(S3 + "Contents",
                    new XElement(S3 + "Key", urlEncoded ? Uri.EscapeDataString(o.Key) : o.Key),
                    new XElement(S3 + "LastModified", File.GetLastWriteTimeUtc(o.File).ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'")),
                    new XElement(S3 + "ETag", ETag(File.ReadAllBytes(o.File))),
                    new XElement(S3 + "Size", new FileInfo(o.File).Length),
                    new XElement(S3 + "StorageClass", "STANDARD")));
            XElement result = new XElement(S3 + "ListBucketResult",
                new XElement(S3 + "Name", bucket),
                new XElement(S3 + "Prefix", prefix),
                new XElement(S3 + "Marker", ""),
                new XElement(S3 + "MaxKeys", 1000),
                urlEncoded ? new XElement(S3 + "EncodingType", "url") : null,
                new XElement(S3 + "IsTruncated", "false"),
                contents);
            Xml(response, 200, result);
        }

        /// <summary>
        /// Content-MD5 is not checked and x-amz-copy-source is not honoured: the body is stored as
        /// sent, where S3 would reject a mismatched digest or copy the named object.
        /// </summary>
        private void Put(HttpListenerRequest request, HttpListenerResponse response, string file, string metaFile)
        {
            byte[] body;
            using (MemoryStream buffer = new MemoryStream())
            {
                request.InputStream.CopyTo(buffer);
                body = buffer.ToArray();
            }
            string contentSha = request.Headers["x-amz-content-sha256"] ?? "";
            if (contentSha.StartsWith("STREAMING-") || (request.Headers["Content-Encoding"] ?? "").Contains("aws-chunked"))
                body = DecodeAwsChunked(body);

            Directory.CreateDirectory(Path.GetDirectoryName(file));
            Directory.CreateDirectory(Path.GetDirectoryName(metaFile));
            File.WriteAllBytes(file, body);
            List<string> meta = new List<string>() { "Content-Type: " + (request.ContentType ?? "application/octet-stream") };
            foreach (string name in request.Headers.AllKeys.Where(n => n.StartsWith("x-amz-meta-", StringComparison.OrdinalIgnoreCase)))
                meta.Add(name.ToLowerInvariant() + ": " + request.Headers[name]);
            File.WriteAllLines(metaFile, meta);

            response.StatusCode = 200;
            response.AddHeader("ETag", ETag(body));
        }

        /// <summary>
        /// Range and conditional headers such as If-None-Match are ignored, so an existing object
        /// always comes back whole with 200, where S3 could answer 206, 304 or 412.
        /// </summary>
        private void Get(HttpListenerRequest request, HttpListenerResponse response, string file, string metaFile, string key)
        {
            if (!File.Exists(file))
            {
                // A HEAD answer carries no body, so the client reads its status alone.
                if (request.HttpMethod == "HEAD")
                    response.StatusCode = 404;
                else
                    Error(response, 404, "NoSuchKey", "The specified key does not exist.", key);
                return;
            }
            byte[] body = File.ReadAllBytes(file);
            response.StatusCode = 200;
            response.ContentType = "application/octet-stream";
            if (File.Exists(metaFile))
            {
                foreach (string line in File.ReadAllLines(metaFile))
                {
                    int colon = line.IndexOf(':');
                    string name = line.Substring(0, colon);
                    string value = line.Substring(colon + 1).Trim();
                    if (name == "Content-Type")
                        response.ContentType = value;
                    else
                        response.AddHeader(name, value);
                }
            }
            response.AddHeader("ETag", ETag(body));
            response.AddHeader("Last-Modified", File.GetLastWriteTimeUtc(file).ToString("r"));
            response.ContentLength64 = body.Length;
            if (request.HttpMethod == "GET")
                response.OutputStream.Write(body, 0, body.Length);
        }

        /// <summary>
        /// The signed-chunk body of a streaming upload: "size-in-hex;chunk-signature=...\r\n",
        /// the data and "\r\n", repeated until a chunk of size 0 (trailers after it are dropped).
        /// </summary>
        private static byte[] DecodeAwsChunked(byte[] body)
        {
            MemoryStream data = new MemoryStream();
            int position = 0;
            while (position < body.Length)
            {
                int lineEnd = IndexOfCrLf(body, position);
                string header = Encoding.ASCII.GetString(body, position, lineEnd - position);
                int size = Convert.ToInt32(header.Split(';')[0].Trim(), 16);
                position = lineEnd + 2;
                if (size == 0)
                    break;
                data.Write(body, position, size);
                position += size + 2;
            }
            return data.ToArray();
        }

        private static int IndexOfCrLf(byte[] body, int start)
        {
            for (int i = start; i < body.Length - 1; i++)
            {
                if (body[i] == '\r' && body[i + 1] == '\n')
                    return i;
            }
            throw new InvalidDataException("Bad aws-chunked body.");
        }

        private static string ETag(byte[] body)
        {
            using (MD5 md5 = MD5.Create())
            {
                return "\"" + string.Concat(md5.ComputeHash(body).Select(b => b.ToString("x2"))) + "\"";
            }
        }

        private static void Error(HttpListenerResponse response, int status, string code, string message, string key = null)
        {
            Xml(response, status, new XElement("Error",
                new XElement("Code", code),
                new XElement("Message", message),
                key == null ? null : new XElement("Key", key),
                new XElement("RequestId", Guid.NewGuid().ToString("N"))));
        }

        private static void Xml(HttpListenerResponse response, int status, XElement element)
        {
            byte[] body = Encoding.UTF8.GetBytes(new XDeclaration("1.0", "UTF-8", null) + element.ToString(SaveOptions.DisableFormatting));
            response.StatusCode = status;
            response.ContentType = "application/xml";
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
        }
    }
}
