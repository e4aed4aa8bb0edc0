using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace Ralbevio.AppLife.Update
{
    /// <summary>
    /// The list of published updates that an update location holds in its folder (or at its URL),
    /// beside one package file per update. MakeUpdate's publishing writes it; the UpdateController
    /// reads it.
    /// </summary>
    [XmlRoot("Updates")]
    public class UpdateList
    {
        /// <summary>The name of the list's file in the update location.</summary>
        public const string FileName = "Updates.xml";

        private static readonly XmlSerializer Serializer = new(typeof(UpdateList));

        [XmlElement("Update")]
        public List<UpdateInfo> Updates { get; set; } = [];

        /// <summary>
        /// Opens a file of an update location: a folder, or an http(s) address.
        /// </summary>
        public static Stream OpenFile(string location, string name)
        {
            if (location.StartsWith("http", StringComparison.OrdinalIgnoreCase))
            {
                return new WebClient().OpenRead(location.TrimEnd('/') + "/" + Uri.EscapeDataString(name));
            }

            return File.OpenRead(Path.Combine(location, name));
        }

        /// <summary>Reads the list of an update location; a folder without one has nothing published.</summary>
        public static UpdateList Read(string location)
        {
            if (Directory.Exists(location) && !File.Exists(Path.Combine(location, FileName)))
            {
                return new UpdateList();
            }

            using Stream stream = OpenFile(location, FileName);
            return Read(stream);
        }

        public static UpdateList Read(Stream stream)
        {
            return (UpdateList)Serializer.Deserialize(stream);
        }

        public void Write(Stream stream)
        {
            Serializer.Serialize(stream, this);
        }
    }

    /// <summary>
    /// One published update: what a client reads before it downloads the package.
    /// </summary>
    public class UpdateInfo
    {
        [XmlIgnore]
        public Version Version { get; set; }

        [XmlAttribute("Version")]
        public string VersionText { get => Version?.ToString(); set => Version = new Version(value); }

        [XmlAttribute]
        public DateTime PostedDateUtc { get; set; }

        /// <summary>Base64 RSA (SHA-256) signature of the package file.</summary>
        [XmlAttribute]
        public string Signature { get; set; }

        /// <summary>The package's file name in the update location.</summary>
        [XmlAttribute]
        public string Package { get; set; }

        /// <summary>True for limited availability (a test update).</summary>
        [XmlAttribute]
        public bool IsTest { get; set; }

        [XmlAttribute]
        public ForceElevationMode ElevationMode { get; set; }

        [XmlElement("Target")]
        public List<TargetVersion> Targets { get; set; } = [];

        public string Summary { get; set; }

        /// <summary>The HTML summary, gzip-compressed and Base64-encoded.</summary>
        public string RichSummary { get; set; }

        [XmlElement("TranslatedSummary")]
        public List<TranslatedSummary> TranslatedSummaries { get; set; } = [];

        public string CustomData { get; set; }

        /// <summary>Set by the controller: the summaries of every update that this one brings.</summary>
        [XmlIgnore]
        public string HistoricalSummary { get; set; }

        /// <summary>True when this update may be applied to <paramref name="version"/>.</summary>
        public bool Fits(Version version)
        {
            return (Targets.Count == 0) || Targets.Any(target => target.Matches(version));
        }

        /// <summary>True when <paramref name="package"/> is signed by the key whose public part is <paramref name="publicKeyXml"/>.</summary>
        public bool IsSignedPackage(byte[] package, string publicKeyXml)
        {
            try
            {
                using RSACryptoServiceProvider rsa = new();
                rsa.FromXmlString(publicKeyXml);
                return rsa.VerifyData(package, "SHA256", Convert.FromBase64String(Signature));
            }
            catch (Exception ex) when (ex is CryptographicException || ex is FormatException || ex is ArgumentNullException)
            {
                return false;
            }
        }
    }

    /// <summary>A summary in one of the project's extra languages.</summary>
    public class TranslatedSummary
    {
        [XmlAttribute]
        public string Language { get; set; }

        [XmlAttribute]
        public string RichText { get; set; }

        [XmlText]
        public string Text { get; set; }
    }

    /// <summary>
    /// A version an update applies to: exactly, or as a minimum. Version 0.0.0.0 stands for all versions.
    /// </summary>
    public class TargetVersion
    {
        public TargetVersion()
        {
        }

        public TargetVersion(Version version, bool isMinimum)
        {
            Version = version;
            IsMinimum = isMinimum;
        }

        [XmlIgnore]
        public Version Version { get; set; }

        [XmlAttribute("Version")]
        public string VersionText { get => Version.ToString(); set => Version = new Version(value); }

        [XmlAttribute("Minimum")]
        public bool IsMinimum { get; set; }

        [XmlIgnore]
        public string Text => IsAll ? "All versions" : (IsMinimum ? "≥" : string.Empty) + Version;

        private bool IsAll => Version == new Version(0, 0, 0, 0);

        public bool Matches(Version version)
        {
            return IsAll || (IsMinimum ? version >= Version : version == Version);
        }
    }

    /// <summary>How the update asks to be run.</summary>
    public enum ForceElevationMode
    {
        /// <summary>As the project's actions need.</summary>
        None,

        /// <summary>In the application's process, not elevated.</summary>
        Application,

        /// <summary>Elevated through UAC.</summary>
        ApplicationElevated,

        /// <summary>Through the update service.</summary>
        Service
    }

    /// <summary>
    /// The work of one action of an update: gathered into the package when the update is built,
    /// carried out on the application's folder when it is applied. Custom actions derive from it.
    /// </summary>
    public abstract class UpdateAction
    {
        /// <summary>The action's settings, from the project.</summary>
        public Dictionary<string, string> Settings { get; } = [];

        /// <summary>Adds what the action needs to the package, under <paramref name="prefix"/>.</summary>
        public virtual void Build(ZipArchive package, string prefix, string baseDirectory)
        {
        }

        /// <summary>Carries out the action.</summary>
        public abstract void Apply(ZipArchive package, string prefix, string applicationDirectory);
    }

    /// <summary>
    /// Adds or replaces files in the application's folder. Setting "Files": the files, relative to
    /// the action base directory, separated by semicolons.
    /// </summary>
    public class ReplaceFilesAction : UpdateAction
    {
        public override void Build(ZipArchive package, string prefix, string baseDirectory)
        {
            foreach (string file in Settings["Files"].Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries))
            {
                package.CreateEntryFromFile(Path.Combine(baseDirectory, file.Trim()), prefix + file.Trim().Replace('\\', '/'));
            }
        }

        public override void Apply(ZipArchive package, string prefix, string applicationDirectory)
        {
            foreach (ZipArchiveEntry entry in package.Entries.Where(e => e.FullName.StartsWith(prefix, StringComparison.Ordinal)))
            {
                string target = Path.Combine(applicationDirectory, entry.FullName.Substring(prefix.Length));
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                // Written beside the file, then renamed over it, so a file in use is replaced too.
                entry.ExtractToFile(target + ".new", true);
                if (File.Exists(target))
                {
                    File.Delete(target + ".old");
                    File.Move(target, target + ".old");
                }

                File.Move(target + ".new", target);
                try
                {
                    File.Delete(target + ".old");
                }
                catch (IOException)
                {
                }
                catch (UnauthorizedAccessException)
                {
                }
            }
        }
    }

    /// <summary>
    /// An update's package: a zip of the manifest, each action's files and the assemblies of custom actions.
    /// </summary>
    public static class UpdatePackage
    {
        private const string Manifest = "update.xml";

        /// <summary>Builds the package of <paramref name="actions"/>.</summary>
        public static byte[] Build(IEnumerable<UpdateAction> actions, string baseDirectory)
        {
            using MemoryStream memory = new();
            using (ZipArchive package = new(memory, ZipArchiveMode.Create))
            {
                XElement manifest = new("Actions");
                foreach (UpdateAction action in actions)
                {
                    Type type = action.GetType();
                    XElement element = new("Action", new XAttribute("Type", type.FullName),
                        action.Settings.Select(s => new XElement("Setting", new XAttribute("Name", s.Key), s.Value)));
                    if (type.Assembly != typeof(UpdateAction).Assembly)
                    {
                        string assemblyEntry = "assemblies/" + Path.GetFileName(type.Assembly.Location);
                        if (!manifest.Elements().Any(e => (string)e.Attribute("Assembly") == assemblyEntry))
                        {
                            package.CreateEntryFromFile(type.Assembly.Location, assemblyEntry);
                        }

                        element.SetAttributeValue("Assembly", assemblyEntry);
                    }

                    action.Build(package, manifest.Elements().Count() + "/", baseDirectory);
                    manifest.Add(element);
                }

                using Stream stream = package.CreateEntry(Manifest).Open();
                manifest.Save(stream);
            }

            return memory.ToArray();
        }

        /// <summary>Carries out the package's actions on <paramref name="applicationDirectory"/>.</summary>
        public static void Apply(string packageFile, string applicationDirectory)
        {
            using ZipArchive package = ZipFile.OpenRead(packageFile);
            XElement manifest;
            using (Stream stream = package.GetEntry(Manifest).Open())
            {
                manifest = XElement.Load(stream);
            }

            int index = 0;
            foreach (XElement element in manifest.Elements("Action"))
            {
                Assembly assembly = typeof(UpdateAction).Assembly;
                if ((string)element.Attribute("Assembly") is string assemblyEntry)
                {
                    using MemoryStream bytes = new();
                    using (Stream stream = package.GetEntry(assemblyEntry).Open())
                    {
                        stream.CopyTo(bytes);
                    }

                    assembly = Assembly.Load(bytes.ToArray());
                }

                UpdateAction action = (UpdateAction)Activator.CreateInstance(assembly.GetType((string)element.Attribute("Type"), true));
                foreach (XElement setting in element.Elements("Setting"))
                {
                    action.Settings[(string)setting.Attribute("Name")] = setting.Value;
                }

                action.Apply(package, index++ + "/", applicationDirectory);
            }
        }
    }

    /// <summary>Thrown when an update can't be applied.</summary>
    [Serializable]
    public class UpdateException : Exception
    {
        public UpdateException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
