using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// Asked before a project of an older format is converted; returning false stops the load.
    /// </summary>
    internal delegate bool LoadProjectCallback(Version projectVersion, bool willConvert, string fileName, string backupFileName);

    /// <summary>Where the update version comes from.</summary>
    internal enum PublishVersionMode
    {
        /// <summary>Given with each build.</summary>
        Direct,

        /// <summary>The version of the file the project links.</summary>
        Linked
    }

    internal enum UpdateTargetMode
    {
        /// <summary>The project's target list.</summary>
        Other,

        /// <summary>The last update published to the project's publish locations.</summary>
        LastPublishedUpdate
    }

    /// <summary>
    /// An update project: an XML file whose root element, UpdateProject, carries the format version
    /// and holds the settings, publish locations, action lists and the key pair that signs updates.
    /// </summary>
    internal class UpdateProject
    {
        private static readonly Version CurrentFormatVersion = new(6, 0);
        private readonly XDocument mDocument;

        private UpdateProject(string fileName, XDocument document, string keyPairPassword)
        {
            mDocument = document;
            SaveLocation = fileName;
            KeyPairPassword = keyPairPassword;
            KeyPair = readKeyPair(Root.Element("KeyPair"), keyPairPassword);
            ExtraLanguages = Root.Elements("Language").Select(e => new CultureInfo(e.Value)).ToList();
            Targets = Root.Elements("Target").Select(e => new TargetVersion(new Version((string)e.Attribute("Version")), (bool?)e.Attribute("Minimum") ?? false)).ToList();
            TranslatedPlainSummaryTexts = Root.Elements("TranslatedSummary").ToDictionary(e => (string)e.Attribute("Language"), e => e.Value);
            TranslatedRichSummaries = Root.Elements("TranslatedSummary").ToDictionary(e => (string)e.Attribute("Language"), e => (string)e.Attribute("Rich") ?? string.Empty);
            PublishLocations = Root.Elements("PublishLocation").Select(e => new PublishLocation(e)).ToList();
            ActionLists = Root.Elements("ActionList").Select(e => new ProjectActionList(e)).ToList();
            LogFile = new ProjectLogFile(fileName + "l");
        }

        /// <summary>Raised before a read-only project file is made writable to be saved; cancel to leave it.</summary>
        internal event CancelEventHandler UnsetReadOnlyRequested;

        internal string SaveLocation { get; }

        internal ProjectLogFile LogFile { get; }

        internal string KeyPairPassword { get; }

        /// <summary>The RSA key pair (key XML) that signs the project's updates.</summary>
        internal string KeyPair { get; }

        internal PublishVersionMode PublishVersionMode => (PublishVersionMode)Enum.Parse(typeof(PublishVersionMode), get("PublishVersionMode") ?? nameof(PublishVersionMode.Direct));

        internal Version PublishVersion
        {
            get => get("PublishVersion") is string version ? new Version(version) : null;
            set => Root.SetElementValue("PublishVersion", value);
        }

        /// <summary>The file whose version a linked project takes, relative to the action base directory.</summary>
        internal string VersionFile => get("VersionFile");

        internal UpdateTargetMode TargetMode
        {
            get => (UpdateTargetMode)Enum.Parse(typeof(UpdateTargetMode), get("TargetMode") ?? nameof(UpdateTargetMode.Other));
            set => Root.SetElementValue("TargetMode", value);
        }

        internal List<TargetVersion> Targets { get; }

        internal bool IsTest
        {
            get => (bool?)Root.Element("IsTest") ?? false;
            set => Root.SetElementValue("IsTest", value);
        }

        internal bool UseRichSummaries => (bool?)Root.Element("UseRichSummaries") ?? false;

        internal List<CultureInfo> ExtraLanguages { get; }

        internal string CurrentPlainSummary
        {
            get => get("Summary");
            set => Root.SetElementValue("Summary", value);
        }

        /// <summary>The HTML summary, gzip-compressed and Base64-encoded.</summary>
        internal string CurrentRichSummary
        {
            get => get("RichSummary");
            set => Root.SetElementValue("RichSummary", value);
        }

        internal Dictionary<string, string> TranslatedPlainSummaryTexts { get; }

        internal Dictionary<string, string> TranslatedRichSummaries { get; }

        internal string CurrentCustomData
        {
            get => get("CustomData");
            set => Root.SetElementValue("CustomData", value);
        }

        internal string ActionBaseDirectory
        {
            get => get("ActionBaseDirectory");
            set => Root.SetElementValue("ActionBaseDirectory", value);
        }

        internal string PreBuildScript => get("PreBuildScript");

        internal string PostBuildScript => get("PostBuildScript");

        internal List<PublishLocation> PublishLocations { get; }

        internal List<ProjectActionList> ActionLists { get; }

        private XElement Root => mDocument.Root;

        /// <summary>
        /// Loads a project. A project of an older format is converted once <paramref name="callback"/>
        /// agrees, after a backup copy is made. A protected key pair needs <paramref name="keyPairPassword"/>.
        /// </summary>
        /// <exception cref="WrongPasscodeException">The key pair password is missing or wrong.</exception>
        internal static UpdateProject LoadUpdateProject(string fileName, IServiceProvider serviceProvider, LoadProjectCallback callback, string keyPairPassword)
        {
            XDocument document = XDocument.Load(fileName);
            Version formatVersion = new((string)document.Root.Attribute("FormatVersion") ?? "1.0");
            if (formatVersion < CurrentFormatVersion)
            {
                string backupFileName = fileName + ".bak";
                if ((callback is not null) && !callback(formatVersion, true, fileName, backupFileName))
                {
                    throw new InvalidOperationException("The project was not converted.");
                }

                File.Copy(fileName, backupFileName, true);
                document.Root.SetAttributeValue("FormatVersion", CurrentFormatVersion);
            }

            return new UpdateProject(fileName, document, keyPairPassword);
        }

        /// <summary>Writes the project to its file, asking first when the file is read-only.</summary>
        internal void EnsureSaved()
        {
            Root.Elements("Target").Remove();
            Root.Add(Targets.Select(t => new XElement("Target", new XAttribute("Version", t.Version), new XAttribute("Minimum", t.IsMinimum))));
            Root.Elements("TranslatedSummary").Remove();
            Root.Add(TranslatedPlainSummaryTexts.Select(p => new XElement("TranslatedSummary",
                new XAttribute("Language", p.Key),
                new XAttribute("Rich", TranslatedRichSummaries.TryGetValue(p.Key, out string rich) ? rich : string.Empty),
                p.Value)));

            if ((File.GetAttributes(SaveLocation) & FileAttributes.ReadOnly) != 0)
            {
                CancelEventArgs e = new();
                UnsetReadOnlyRequested?.Invoke(this, e);
                if (e.Cancel)
                {
                    return;
                }

                File.SetAttributes(SaveLocation, FileAttributes.Normal);
            }

            mDocument.Save(SaveLocation);
        }

        /// <summary>Closes the project's files; the log file is complete only after this.</summary>
        internal void CloseFile()
        {
            LogFile.Close();
        }

        /// <summary>
        /// A protected key pair is Base64 of a 16-byte IV followed by the key XML encrypted with
        /// AES-256-CBC, whose key is the SHA-256 hash of the UTF-8 password.
        /// </summary>
        private static string readKeyPair(XElement element, string password)
        {
            if ((element is null) || !((bool?)element.Attribute("Protected") ?? false))
            {
                return element?.Value;
            }

            if (!string.IsNullOrEmpty(password))
            {
                try
                {
                    byte[] data = Convert.FromBase64String(element.Value);
                    using Aes aes = Aes.Create();
                    using SHA256 sha = SHA256.Create();
                    aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(password));
                    aes.IV = data.Take(16).ToArray();
                    string keyPair = Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16));
                    if (keyPair.StartsWith("<RSAKeyValue>", StringComparison.Ordinal))
                    {
                        return keyPair;
                    }
                }
                catch (CryptographicException)
                {
                }
            }

            throw new WrongPasscodeException();
        }

        private string get(string name)
        {
            return (string)Root.Element(name);
        }
    }

    /// <summary>A place the project's updates are published to: an update location folder or address.</summary>
    internal class PublishLocation
    {
        private string mUserName;
        private string mPassword;

        internal PublishLocation()
        {
        }

        internal PublishLocation(XElement element)
        {
            Name = (string)element.Attribute("Name");
            RawUploadDirectory = (string)element.Attribute("Directory");
            mUserName = (string)element.Attribute("UserName");
            mPassword = (string)element.Attribute("Password");
            DoNotUpdateGlobalData = (bool?)element.Attribute("DoNotUpdateGlobalData") ?? false;
        }

        internal string Name { get; set; }

        /// <summary>The location as the project gives it; environment variables (%NAME%) are expanded on use.</summary>
        internal string RawUploadDirectory { get; set; }

        internal bool DoNotUpdateGlobalData { get; set; }

        internal string GetUploadDirectory(UpdateProject project)
        {
            return Environment.ExpandEnvironmentVariables(RawUploadDirectory ?? string.Empty);
        }

        internal string GetUserName(object owner)
        {
            return mUserName;
        }

        internal void SetUserName(string userName, object owner)
        {
            mUserName = userName;
        }

        internal string GetPassword(object owner)
        {
            return mPassword;
        }

        internal void SetPassword(string password, object owner)
        {
            mPassword = password;
        }
    }

    /// <summary>A named list of actions; each Action element names its type and holds its Setting elements.</summary>
    internal class ProjectActionList
    {
        internal ProjectActionList(XElement element)
        {
            Name = (string)element.Attribute("Name");
            ActionBuilders = element.Elements("Action").Select(e => new ActionBuilder(e)).ToList();
        }

        internal string Name { get; }

        internal List<ActionBuilder> ActionBuilders { get; }
    }

    /// <summary>An action of a project, and the action object it resolves to.</summary>
    internal class ActionBuilder
    {
        internal ActionBuilder(XElement element)
        {
            TypeName = (string)element.Attribute("Type");
            Settings = element.Elements("Setting").ToDictionary(e => (string)e.Attribute("Name"), e => e.Value);
        }

        internal string TypeName { get; }

        internal Dictionary<string, string> Settings { get; }

        /// <summary>Set by <see cref="ActionAssemblyManager.SetCurrentProject"/>.</summary>
        internal UpdateAction Action { get; set; }
    }

    /// <summary>The key pair password is missing or wrong.</summary>
    [Serializable]
    internal class WrongPasscodeException : Exception
    {
        internal WrongPasscodeException() : base("The key pair password is wrong or missing.")
        {
        }
    }

    /// <summary>Identifies one build in the project's log.</summary>
    internal class ProjectLogEntryId
    {
        internal ProjectLogEntryId(Version version, DateTime postedDateUtc, string signature)
        {
            Version = version;
            PostedDateUtc = postedDateUtc;
            Signature = signature;
        }

        internal Version Version { get; }

        internal DateTime PostedDateUtc { get; }

        internal string Signature { get; }

        public override string ToString()
        {
            return string.Format(CultureInfo.InvariantCulture, "{0}_{1:yyyyMMdd'T'HHmmss'Z'}", Version, PostedDateUtc);
        }
    }

    /// <summary>
    /// The project's log: a zip beside the project file with, per build, a folder holding the
    /// build's log (Log.txt), its signature (Signature.txt) and a copy of the project (Project.aup).
    /// </summary>
    internal class ProjectLogFile
    {
        private readonly string mPath;
        private ZipArchive mArchive;

        internal ProjectLogFile(string path)
        {
            mPath = path;
        }

        internal void AppendUpdateLog(ProjectLogEntryId id, string log, byte[] projectCopy)
        {
            mArchive ??= ZipFile.Open(mPath, ZipArchiveMode.Update);
            write(id + "/Log.txt", Encoding.UTF8.GetBytes(log));
            write(id + "/Signature.txt", Encoding.UTF8.GetBytes(id.Signature));
            if (projectCopy is not null)
            {
                write(id + "/Project.aup", projectCopy);
            }
        }

        internal void Close()
        {
            mArchive?.Dispose();
            mArchive = null;
        }

        private void write(string name, byte[] data)
        {
            mArchive.GetEntry(name)?.Delete();
            using Stream stream = mArchive.CreateEntry(name).Open();
            stream.Write(data, 0, data.Length);
        }
    }

    internal static class TextHelper
    {
        /// <summary>Gives every line break the platform's form.</summary>
        internal static string FixupNewLines(string text)
        {
            return Regex.Replace(text, "\r\n|\r|\n", Environment.NewLine);
        }
    }
}
