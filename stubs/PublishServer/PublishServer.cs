// Replacement for the publishing server that MakeUpdateCmd talks to: a small HTTP server on
// 127.0.0.1. Its data folder holds a folder per application id:
//   Users.txt        the users allowed to publish, a line each: "<user> <CLI token>"
//   Project.aup      the application's update project
//   Project.aupl     the project's log, once a build has uploaded it
//   <version>.access the access list of a published update, one user a line
//   Updates/         the update location: Updates.xml and the packages
// Calls (each with ?app=<id>&user=<user>&token=<token>, checked against Users.txt):
//   GET project, GET log, POST log, POST package&name=<file>, POST publish&access=<a;b>
// and, for update clients, without credentials: GET updates/<id>/<file>.
using System;
using System.Collections.Specialized;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using Ralbevio.AppLife.Update;

namespace PublishServer
{
    public class PublishServer
    {
        private readonly HttpListener mListener = new();
        private readonly string mDataFolder;

        public PublishServer(int port, string dataFolder)
        {
            mListener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            mDataFolder = dataFolder;
        }

        public static int Main(string[] args)
        {
            if (args.Length != 2)
            {
                Console.Error.WriteLine("Usage: PublishServer <port> <dataFolder>");
                return 1;
            }

            new PublishServer(int.Parse(args[0]), args[1]).Start();
            Console.WriteLine("Publishing server on http://127.0.0.1:{0}/ with data in {1}", args[0], Path.GetFullPath(args[1]));
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        public void Start()
        {
            mListener.Start();
            new Thread(serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            mListener.Close();
        }

        private void serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = mListener.GetContext();
                }
                catch (Exception ex) when (ex is HttpListenerException || ex is ObjectDisposedException || ex is InvalidOperationException)
                {
                    return;
                }

                handle(context);
            }
        }

        /// <summary>Calls are handled one at a time, so that publishing never races.</summary>
        private void handle(HttpListenerContext context)
        {
            int status = 200;
            byte[] body = [];
            try
            {
                string[] path = context.Request.Url.AbsolutePath.Trim('/').Split('/');
                if ((path[0] == "updates") && (path.Length == 3))
                {
                    body = File.ReadAllBytes(Path.Combine(mDataFolder, Guid.Parse(path[1]).ToString(), "Updates", Path.GetFileName(Uri.UnescapeDataString(path[2]))));
                }
                else
                {
                    NameValueCollection query = context.Request.QueryString;
                    string application = authorize(query);
                    byte[] request = readAll(context.Request.InputStream);
                    string updates = Path.Combine(application, "Updates");
                    switch (context.Request.HttpMethod + " " + path[0])
                    {
                        case "GET project":
                            body = File.ReadAllBytes(Path.Combine(application, "Project.aup"));
                            break;
                        case "GET log":
                            body = File.ReadAllBytes(Path.Combine(application, "Project.aupl"));
                            break;
                        case "POST log":
                            File.WriteAllBytes(Path.Combine(application, "Project.aupl"), request);
                            break;
                        case "POST package":
                            Directory.CreateDirectory(updates);
                            File.WriteAllBytes(Path.Combine(updates, Path.GetFileName(query["name"])), request);
                            break;
                        case "POST publish":
                            publish(application, updates, UpdateList.Read(new MemoryStream(request)), query["access"]);
                            break;
                        default:
                            status = 404;
                            break;
                    }
                }
            }
            catch (UnauthorizedAccessException)
            {
                status = 403;
            }
            catch (Exception ex) when (ex is FileNotFoundException || ex is DirectoryNotFoundException)
            {
                status = 404;
            }
            catch (Exception ex)
            {
                status = 400;
                body = System.Text.Encoding.UTF8.GetBytes(ex.Message);
            }

            context.Response.StatusCode = status;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        /// <summary>The application's folder, once its user and token are found in its Users.txt.</summary>
        private string authorize(NameValueCollection query)
        {
            string application = Path.Combine(mDataFolder, Guid.Parse(query["app"]).ToString());
            string users = Path.Combine(application, "Users.txt");
            Guid token = Guid.Parse(query["token"]);
            if (!File.Exists(users) || !File.ReadAllLines(users)
                .Select(line => line.Split(new[] { ' ', '\t' }, StringSplitOptions.RemoveEmptyEntries))
                .Any(entry => (entry.Length == 2) && (entry[0] == query["user"]) && Guid.TryParse(entry[1], out Guid known) && (known == token)))
            {
                throw new UnauthorizedAccessException();
            }

            return application;
        }

        /// <summary>Adds the posted updates, whose packages were uploaded before, to the application's update location.</summary>
        private static void publish(string application, string updates, UpdateList posted, string access)
        {
            UpdateList list = UpdateList.Read(updates);
            foreach (UpdateInfo update in posted.Updates)
            {
                if (!File.Exists(Path.Combine(updates, Path.GetFileName(update.Package))))
                {
                    throw new InvalidOperationException("The package " + update.Package + " was not uploaded.");
                }

                list.Updates.RemoveAll(known => known.Version == update.Version);
                list.Updates.Add(update);
                File.WriteAllText(Path.Combine(application, update.Version + ".access"), (access ?? string.Empty).Replace(';', '\n'));
            }

            using Stream stream = File.Create(Path.Combine(updates, UpdateList.FileName));
            list.Write(stream);
        }

        private static byte[] readAll(Stream stream)
        {
            using MemoryStream memory = new();
            stream.CopyTo(memory);
            return memory.ToArray();
        }
    }
}
