/*
 * Starts a publishing server on a free loopback port with a new temporary data folder and points
 * ServerLoginManager.PUBLISHLOCATION at it. It also makes one RSA key pair for every project it
 * puts. Put writes a project folder with Users.txt and Project.aup, and Run executes
 * ProjectBuilder.Process in-process with Console.Out captured. Console.Out and PUBLISHLOCATION are
 * shared by the whole process, so the assembly disables parallel tests.
 */
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using Ralbevio.AppLife.Update.MakeUpdate;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MakeUpdateCmd.Tests
{
    /// <summary>The publishing server replacement on a free loopback port, and projects put on it.</summary>
    public sealed class ServerFixture : IDisposable
    {
        /// <summary>An action list that puts app.txt, from the action base directory, into the update.</summary>
        internal const string Files = "<ActionList Name='Main'><Action Type='ReplaceFilesAction'><Setting Name='Files'>app.txt</Setting></Action></ActionList>";
        /// <summary>
        /// Every project put by the fixture lists user alice with this token, and it is the one
        /// Build sends.
        /// </summary>
        internal static readonly Guid Token = Guid.NewGuid();
        private readonly PublishServer.PublishServer mServer;

        public ServerFixture()
        {
            Data = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            // Binding to port 0 lets the system pick a free port. The probe is then stopped so
            // that the server's listener can take that port.
            TcpListener probe = new(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Address = "http://127.0.0.1:" + port + "/";
            mServer = new PublishServer.PublishServer(port, Data);
            mServer.Start();
            // The builder contacts the server through this static setting.
            ServerLoginManager.PUBLISHLOCATION = Address;
            using RSACryptoServiceProvider rsa = new(1024);
            KeyPair = rsa.ToXmlString(true);
            PublicKey = rsa.ToXmlString(false);
        }

        internal string Data { get; }

        internal string Address { get; }

        internal string KeyPair { get; }

        internal string PublicKey { get; }

        /// <summary>Puts a project with <paramref name="settings"/> (elements), a publish location and the key pair on the server; user "alice" may publish.</summary>
        internal Guid Put(string settings, string keyPairPassword = null, string formatVersion = "6.0")
        {
            Guid app = Guid.NewGuid();
            string folder = Directory.CreateDirectory(Path.Combine(Data, app.ToString())).FullName;
            File.WriteAllText(Path.Combine(folder, "Users.txt"), "alice " + Token + "\n");
            // The settings are inserted unescaped as child elements of UpdateProject.
            XElement project = XElement.Parse("<UpdateProject FormatVersion='" + formatVersion + "'>" + settings + "</UpdateProject>");
            project.Add(new XElement("PublishLocation", new XAttribute("Name", "Server"), new XAttribute("Directory", Address + "updates/" + app)));
            // Without a password the key pair XML is stored as is with Protected false, otherwise
            // it is encrypted by protect and marked Protected true.
            project.Add(new XElement("KeyPair", keyPairPassword is null ? KeyPair : protect(keyPairPassword), new XAttribute("Protected", keyPairPassword is not null)));
            project.Save(Path.Combine(folder, "Project.aup"));
            return app;
        }

        /// <summary>Runs MakeUpdateCmd's processing of <paramref name="args"/>; its exit code and output.</summary>
        internal static (int ExitCode, string Output) Run(params string[] args)
        {
            TextWriter console = Console.Out;
            StringWriter output = new();
            Console.SetOut(output);
            try
            {
                return (new ProjectBuilder().Process(args), output.ToString());
            }
            finally
            {
                // Restores the real console even if Process throws.
                Console.SetOut(console);
            }
        }

        internal static (int ExitCode, string Output) Build(Guid app, params string[] switches)
        {
            // The argument order is application id, user, token and then the switches.
            return Run(new[] { app.ToString(), "alice", Token.ToString() }.Concat(switches).ToArray());
        }

        /// <summary>A new folder holding app.txt.</summary>
        internal static string NewFolder()
        {
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
            File.WriteAllText(Path.Combine(folder, "app.txt"), "new file");
            return folder;
        }

        public void Dispose()
        {
            // Closing the listener makes GetContext fail, which ends the serving thread.
            mServer.Stop();
        }

        private string protect(string password)
        {
            using Aes aes = Aes.Create();
            using SHA256 sha = SHA256.Create();
            // SHA-256 turns the password into a 32-byte AES key. The random IV is put in front of
            // the ciphertext before Base64 encoding.
            aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(password));
            byte[] key = Encoding.UTF8.GetBytes(KeyPair);
            return Convert.ToBase64String(aes.IV.Concat(aes.CreateEncryptor().TransformFinalBlock(key, 0, key.Length)).ToArray());
        }
    }
}
