// Stand-in for the company's update web server: serves a folder over HTTP on 127.0.0.1 and asks for
// Basic credentials. Usage: UpdateServer.exe <folder> <port> <user> <password> [delay ms before each answer]
// A URL path maps to the same relative path under <folder>; missing files answer 404.
using System;
using System.IO;
using System.Net;
using System.Threading;

namespace StandIns
{
    static class UpdateServer
    {
        static int Main(string[] args)
        {
            if (args.Length < 4)
            {
                Console.Error.WriteLine("Usage: UpdateServer.exe <folder> <port> <user> <password> [delay ms]");
                return 1;
            }
            string root = Path.GetFullPath(args[0]);
            string user = args[2], password = args[3];
            int delay = args.Length > 4 ? int.Parse(args[4]) : 0;
            var listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", int.Parse(args[1])));
            listener.AuthenticationSchemes = AuthenticationSchemes.Basic;
            listener.Start();
            Console.WriteLine("Serving {0} on http://127.0.0.1:{1}/", root, args[1]);
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                ThreadPool.QueueUserWorkItem(_ => Answer(context, root, user, password, delay));
            }
        }

        static void Answer(HttpListenerContext context, string root, string user, string password, int delay)
        {
            var response = context.Response;
            try
            {
                if (delay > 0) Thread.Sleep(delay);
                var identity = context.User == null ? null : context.User.Identity as HttpListenerBasicIdentity;
                string path = Path.GetFullPath(Path.Combine(root, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart('/')));
                if (identity == null || identity.Name != user || identity.Password != password)
                {
                    response.StatusCode = 401;
                    response.AddHeader("WWW-Authenticate", "Basic realm=\"updates\"");
                }
                else if (!path.StartsWith(root) || !File.Exists(path))
                {
                    response.StatusCode = 404;
                }
                else
                {
                    byte[] body = File.ReadAllBytes(path);
                    response.ContentType = "application/octet-stream";
                    response.ContentLength64 = body.Length;
                    response.OutputStream.Write(body, 0, body.Length);
                }
                Console.WriteLine("{0} {1} -> {2}", context.Request.HttpMethod, context.Request.Url.AbsolutePath, response.StatusCode);
                response.Close();
            }
            catch (Exception ex)
            {
                Console.Error.WriteLine(ex.Message);
            }
        }
    }
}
