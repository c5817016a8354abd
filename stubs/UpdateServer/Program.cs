// Stands in for the update web server that 036 (the Updates Manager) reads: it serves, from a folder,
// the lists of updates (GET /s/<class>, one JSON line: [{title, detail, archived, files:[{fileName,
// downloadUrl, hash}]}]) and the files they point at, over plain HTTP on 127.0.0.1.
// A folder gives an empty page (the server is up); a missing path gives 404.
// Usage: UpdateServer.exe <folder> [port]   (port 8765 by default)
using System;
using System.IO;
using System.Net;

namespace UpdateServer
{
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 1 || !Directory.Exists(args[0]))
            {
                Console.Error.WriteLine("Usage: UpdateServer.exe <folder> [port]");
                return 1;
            }
            string root = Path.GetFullPath(args[0]);
            int port = args.Length > 1 ? int.Parse(args[1]) : 8765;

            var listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", port));
            listener.Start();
            Console.WriteLine("Serving {0} at http://127.0.0.1:{1}/", root, port);

            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                try
                {
                    Serve(root, context);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex.Message);
                }
                finally
                {
                    context.Response.Close();
                }
            }
        }

        static void Serve(string root, HttpListenerContext context)
        {
            string relative = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/');
            string path = Path.GetFullPath(Path.Combine(root, relative));
            byte[] body;

            if (!path.StartsWith(root))
                body = null;
            else if (File.Exists(path))
                body = File.ReadAllBytes(path);
            else if (Directory.Exists(path))
                body = new byte[0];
            else
                body = null;

            Console.WriteLine("{0} {1} -> {2}", context.Request.HttpMethod, context.Request.Url.AbsolutePath, body == null ? 404 : 200);
            if (body == null)
            {
                context.Response.StatusCode = 404;
                return;
            }
            context.Response.ContentLength64 = body.Length;
            if (context.Request.HttpMethod != "HEAD")
                context.Response.OutputStream.Write(body, 0, body.Length);
        }
    }
}
