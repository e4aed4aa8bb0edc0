using System;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Net;
using System.Threading.Tasks;
using Ralbevio.AppLife.Update.MakeUpdate.Tasks;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// The calls to the publishing server. Each names the application, the user and the user's CLI
    /// token; the server refuses a call whose user or token it does not know for that application.
    /// </summary>
    internal class AppLifeServer
    {
        private readonly string mAddress;
        private readonly IWebProxy mProxy;

        internal AppLifeServer(string address, IWebProxy proxy)
        {
            mAddress = address;
            mProxy = proxy;
        }

        /// <summary>
        /// Saves the application's project, and its log when the server keeps one, in the temporary
        /// folder. The result is the project file's path; empty when the server refused.
        /// </summary>
        internal Task<string> GetProjectForCLI(Guid applicationId, string user, Guid token)
        {
            string path = Path.Combine(Path.GetTempPath(), applicationId + ".aup");
            try
            {
                File.WriteAllBytes(path, client().DownloadData(url("project", applicationId, user, token)));
            }
            catch (WebException ex) when (ex.Response is HttpWebResponse)
            {
                return Task.FromResult(string.Empty);
            }

            try
            {
                File.WriteAllBytes(path + "l", client().DownloadData(url("log", applicationId, user, token)));
            }
            catch (WebException ex) when ((ex.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound)
            {
                File.Delete(path + "l");
            }

            return Task.FromResult(path);
        }

        /// <summary>Uploads the project's log file.</summary>
        internal void SaveProjectLogForCLI(Guid applicationId, string user, Guid token, string path)
        {
            client().UploadData(url("log", applicationId, user, token), File.ReadAllBytes(path));
        }

        /// <summary>Uploads the update's package, then adds the update, with its access lists, to the application's update location.</summary>
        internal void PublishUpdateForCLI(Guid applicationId, string user, Guid token, BuiltUpdateInfo update, List<string> accessLists)
        {
            client().UploadData(url("package", applicationId, user, token) + "&name=" + Uri.EscapeDataString(update.Update.Package), update.Package);
            using MemoryStream list = new();
            new UpdateList { Updates = [update.Update] }.Write(list);
            client().UploadData(url("publish", applicationId, user, token) + "&access=" + Uri.EscapeDataString(string.Join(";", accessLists)), list.ToArray());
        }

        private WebClient client()
        {
            return new WebClient { Proxy = mProxy };
        }

        private string url(string call, Guid applicationId, string user, Guid token)
        {
            return string.Format("{0}/{1}?app={2}&user={3}&token={4}", mAddress.TrimEnd('/'), call, applicationId, Uri.EscapeDataString(user), token);
        }
    }

    internal static class ServerLoginManager
    {
        /// <summary>The publishing server's address, from the PublishLocation setting.</summary>
        internal static string PUBLISHLOCATION = ConfigurationManager.AppSettings["PublishLocation"];

        internal static AppLifeServer BuilderServer;
    }

    internal class UserPreferences
    {
        internal static UserPreferences GetUserPreferences()
        {
            return new UserPreferences();
        }

        /// <summary>The proxy from the WebProxy setting; null (no proxy) when it is empty.</summary>
        internal IWebProxy WebProxy => ConfigurationManager.AppSettings["WebProxy"] is { Length: > 0 } address ? new WebProxy(address, true) : null;
    }
}
