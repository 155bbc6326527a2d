// Stand-in for the maker's contribution (publish) server, which this program cannot reach: an HTTP
// server on this machine (http://localhost:PORT/) keeping each contribution's files in a folder,
// CONTRIBUTION/TYPE/NAME (types DESCRIPTION_RTF, DESCRIPTION_HTML, ATTACHMENT). It starts with a
// copy of stubs/data/ContributionServer. statusCheck.rms answers SUCCESS; under contribution/,
// listFiles.rms lists a contribution's files (name, type, size, MD5 hash), downloadFile.rms gives
// one, uploadFile.rms stores the file of a multipart upload, removeFile.rms deletes one; these need
// the contributor's AUTH header (401 without). Started by hand: mono out/ContributionServer.exe [port].
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using Newtonsoft.Json.Linq;

namespace ContributionServer
{
    public class ContributionServer : LocalHttpServer.LocalHttpServer
    {
        /// <summary>
        /// The folder holding the contributions.
        /// </summary>
        public string Folder { get; private set; }

        private ContributionServer(string folder, int port) : base(port)
        {
            Folder = folder;
        }

        /// <summary>
        /// Starts a server on the port (0: a free one) with a new folder holding a copy of
        /// stubs/data/ContributionServer.
        /// </summary>
        public static ContributionServer Start(int port = 0)
        {
            var folder = Path.Combine(Path.GetTempPath(), "contributions-" + Guid.NewGuid().ToString("N"));
            Copy(DataFolder("ContributionServer"), folder);
            return new ContributionServer(folder, port);
        }

        public static void Main(string[] args)
        {
            using (var server = Start(args.Length > 0 ? int.Parse(args[0]) : 0))
            {
                Console.WriteLine("Contribution server on " + server.Url + " (Enter stops it)");
                Console.ReadLine();
            }
        }

        public override void Dispose()
        {
            base.Dispose();
            Directory.Delete(Folder, true);
        }

        protected override void Answer(HttpListenerContext context)
        {
            var request = context.Request;
            var path = request.Url.AbsolutePath.TrimStart('/');
            if (path == "statusCheck.rms")
            {
                Reply(context.Response, 200, Encoding.UTF8.GetBytes("SUCCESS"));
                return;
            }
            if (string.IsNullOrEmpty(request.Headers["AUTH"]))
            {
                Reply(context.Response, 401, new byte[0]);
                return;
            }
            var folder = Path.Combine(Folder, SafeName(request.QueryString["contribution"]));
            Func<string> file = () => Path.Combine(folder, SafeName(request.QueryString["type"]), SafeName(request.QueryString["filename"]));
            switch (path)
            {
                case "contribution/listFiles.rms":
                    var files = Directory.Exists(folder) ? Directory.GetFiles(folder, "*", SearchOption.AllDirectories) : new string[0];
                    var list = new JArray(files.Select(f => new JObject
                    {
                        { "name", Path.GetFileName(f) },
                        { "type", Path.GetFileName(Path.GetDirectoryName(f)) },
                        { "size", new FileInfo(f).Length },
                        { "hash", Hash(f) },
                    }));
                    Reply(context.Response, 200, Encoding.UTF8.GetBytes(list.ToString()));
                    return;
                case "contribution/downloadFile.rms":
                    if (File.Exists(file()))
                        Reply(context.Response, 200, File.ReadAllBytes(file()));
                    else
                        Reply(context.Response, 404, new byte[0]);
                    return;
                case "contribution/uploadFile.rms":
                    Directory.CreateDirectory(Path.GetDirectoryName(file()));
                    File.WriteAllBytes(file(), UploadedFile(request));
                    Reply(context.Response, 200, Encoding.UTF8.GetBytes("OK"));
                    return;
                case "contribution/removeFile.rms":
                    File.Delete(file());
                    Reply(context.Response, 200, Encoding.UTF8.GetBytes("OK"));
                    return;
            }
            Reply(context.Response, 404, new byte[0]);
        }

        /// <summary>
        /// The bytes of the file part of a multipart/form-data body (the whole body otherwise).
        /// </summary>
        private static byte[] UploadedFile(HttpListenerRequest request)
        {
            byte[] body;
            using (var buffer = new MemoryStream())
            {
                request.InputStream.CopyTo(buffer);
                body = buffer.ToArray();
            }
            var boundaryAt = (request.ContentType ?? string.Empty).IndexOf("boundary=", StringComparison.Ordinal);
            if (boundaryAt < 0)
                return body;
            var boundary = Encoding.ASCII.GetBytes("\r\n--" + request.ContentType.Substring(boundaryAt + "boundary=".Length).Trim('"'));
            var start = IndexOf(body, Encoding.ASCII.GetBytes("\r\n\r\n"), 0) + 4;
            var end = IndexOf(body, boundary, start);
            return body.Skip(start).Take(end - start).ToArray();
        }

        private static int IndexOf(byte[] data, byte[] pattern, int from)
        {
            for (var i = from; i <= data.Length - pattern.Length; i++)
            {
                var j = 0;
                while (j < pattern.Length && data[i + j] == pattern[j])
                    j++;
                if (j == pattern.Length)
                    return i;
            }
            throw new InvalidDataException("Malformed multipart body");
        }

        private static string SafeName(string name)
        {
            if (string.IsNullOrEmpty(name) || name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 || name == "." || name == "..")
                throw new ArgumentException("Invalid name: " + name);
            return name;
        }

        private static string Hash(string file)
        {
            using (var md5 = MD5.Create())
            using (var stream = File.OpenRead(file))
                return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant();
        }

        private static void Copy(string from, string to)
        {
            Directory.CreateDirectory(to);
            if (!Directory.Exists(from))
                return;
            foreach (var directory in Directory.GetDirectories(from))
                Copy(directory, Path.Combine(to, Path.GetFileName(directory)));
            foreach (var file in Directory.GetFiles(from))
                File.Copy(file, Path.Combine(to, Path.GetFileName(file)));
        }
    }
}
