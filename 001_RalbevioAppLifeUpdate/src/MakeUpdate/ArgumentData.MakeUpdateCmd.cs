/*
 * Parses the command line for a publish run. The first three positional arguments are an
 * application GUID, a user name and a token GUID; these are sent to a server, which returns the
 * path of a project file to load. Optional "/name:value" switches fill the remaining fields
 * through the lazily built ActionTable. The constructor runs in a fixed order: it parses switches,
 * loads the project with any key pair password a switch set, checks a positional version at index
 * 3 against the project's version mode, reads the queued summary files, and takes the project's
 * first publish location. When help is requested, everything after switch parsing is skipped and
 * the project stays null.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Aspose.Words;
using Ralbevio.AppLife.Update.MakeUpdate;
using Ralbevio.AppLife.Update.MakeUpdateCmd.Properties;
using Microsoft.Win32;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    class ArgumentData
    {
        /// <summary>
        /// Maps switch names, compared without regard to case, to their handlers; ActionTable
        /// builds it on first use.
        /// </summary>
        Dictionary<string, Action<string>> mActionTable;
        bool mSilent;
        bool mShowHelp;

        UpdateProject mProject;
        Version mVersion;
        /// <summary>
        /// Null means no targets switch was given. A one-element array holding null marks the "last
        /// update" keyword. Otherwise there is one entry per listed version.
        /// </summary>
        TargetVersion[] mTargets;
        string mTargetsText;
        bool mUseSummaryText;
        bool mUseRichSummaryText;
        /// <summary>
        /// For a rich summary, this holds the text extracted from the HTML; for a plain summary,
        /// the file's contents.
        /// </summary>
        string mPlainSummaryText;
        /// <summary>
        /// Holds the HTML file's raw bytes, gzip-compressed and base64-encoded by loadRichSummary.
        /// </summary>
        string mRichSummaryText;
        string mCustomData;
        Availability mAvailability;
        /// <summary>
        /// Keys are culture names from the project's extra languages; entries exist only where a
        /// translated file was found.
        /// </summary>
        Dictionary<string, string> mTranslatedPlainSummaryTexts;
        Dictionary<string, string> mTranslatedRichSummaryTexts;
        string mActionBaseDirectory;
        List<PublishLocation> mPublishLocations;
        ForceElevationMode mForceElevationMode;
        List<string> mAccessLists;
        /// <summary>
        /// Summary files given by switches are queued here and read only after the project has
        /// loaded, because reading them depends on project settings.
        /// </summary>
        List<string> mSummaryFileNames;
        /// <summary>
        /// Must be known before the project loads, which is one reason switches are parsed first.
        /// </summary>
        string mKeyPairPassword;

        Guid mCLIToken;
        Guid mApplicationId;

        string mUsername;

        internal ArgumentData(string[] args, Action<string> writeLineCallback)
        {
            // These lists are created before any switch is parsed, because switch handlers append
            // to them.
            mPublishLocations = new List<PublishLocation>();
            mAccessLists = new List<string>();
            mSummaryFileNames = new List<string>();
            mForceElevationMode = ForceElevationMode.None;

            // A single argument is treated as a switch so that help works alone. A single
            // non-switch argument is ignored here and then fails the length check below. With two
            // or three arguments, no switches are parsed at all.
            if (args.Length == 1)
            {
                processOptionalArgument(args[0]);
            }
            else if (args.Length > 3)
            {
                // Switches are parsed before the project is loaded because the key pair password
                // is needed at load time; summary files, which need the project, are read after
                // the load. Non-switch arguments are ignored here, which lets a
                // version at index 3 pass through to the checks below.
                for (int i = 3; i < args.Length; ++i)
                {
                    processOptionalArgument(args[i]);
                }
            }

            // On the help path the constructor returns with the project, version and summary
            // dictionaries still null.
            if (ShowHelp)
            {
                return;
            }
            if (args.Length < 3)
            {
                throw new CommandLineException(Resources.ArgumentException_PublishArgumentsRequired);
            }







            // Positions are fixed: application id, user name, then CLI token.
            string strAppId = args[0];
            mUsername = args[1];
            string strCLIToken = args[2];
            if (strAppId.Length == 0)
            {
                throw new CommandLineException(Resources.ArgumentException_PublishArgumentsRequired);
            }

            if (args.Length == 1 && (args[0].Length > 0) && (args[0][0] == '/'))
            {
                string flag = args[0].Substring(1);
                if ((string.Compare(Resources.Arg_ShowHelp, flag, StringComparison.OrdinalIgnoreCase) == 0)
                || (string.Compare(Resources.Arg_ShowHelp2, flag, StringComparison.OrdinalIgnoreCase) == 0))
                {
                    mShowHelp = true;
                    return;
                }
            }



            // Guid.Parse throws FormatException on a malformed id or token; that exception is not
            // wrapped here.
            mApplicationId = Guid.Parse(strAppId);
            mCLIToken = Guid.Parse(strCLIToken);
            // Assigns the shared static server connection, using the user's proxy preference,
            // before the project is requested through it.
            ServerLoginManager.BuilderServer = new AppLifeServer(ServerLoginManager.PUBLISHLOCATION, UserPreferences.GetUserPreferences().WebProxy);
            var serverResponse = ServerLoginManager.BuilderServer.GetProjectForCLI(mApplicationId, mUsername, mCLIToken);
            // The server result is used as a local file path; an empty result or a path that does
            // not exist stops the run.
            if (string.IsNullOrEmpty(serverResponse.Result) || !File.Exists(serverResponse.Result))
            { throw new InvalidOperationException("Failed to retrieve application from server."); }

            ActionLoadErrorInfo actionErrorInfo;
            try
            {
                // Custom action assemblies are registered from the custom actions folder under the
                // base directory, with Program's resolve handler passed along, before the project
                // loads.
                ActionAssemblyManager.LoadGlobalReferences(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Resources.CustomActionsFolder), Program.AppDomain_AssemblyResolve);
                // The callback refuses any project that would need conversion by throwing. If that
                // exception propagates out of the load, the generic catch below wraps it with the
                // cannot-load message.
                LoadProjectCallback callback = delegate (Version projectVersion, bool willConvert, string fileName, string backupFileName)
                {
                    if (willConvert)
                    {
                        throw new CommandLineException("The specified project is from an older version of AppLife Update and is not compatible with this utility. To upgrade the project, open it in Make Update.");
                    }
                    return true;
                };

                mProject = UpdateProject.LoadUpdateProject(serverResponse.Result, null, callback, mKeyPairPassword);
                // actionErrorInfo is inspected only after the version checks, so a bad or missing
                // version is reported before any action load errors.
                ActionAssemblyManager.SetCurrentProject(mProject, out actionErrorInfo);
            }
            catch (WrongPasscodeException)
            {
                throw new ArgumentException("Passcode is wrong or not provided.");
            }
            catch (Exception ex)
            {
                throw new ArgumentException(Resources.ArgumentException_CannotLoadProject, ex);
            }

            int nextIndex;

            // Direct mode requires a version at index 3, and linked mode forbids one. For example,
            // "id user token 2.1" with a direct-mode project gives mVersion 2.1.
            if (mProject.PublishVersionMode == PublishVersionMode.Direct)
            {
                writeLineCallback(Resources.Output_ProjectHasDirectVersion);
                if (args.Length < 4)
                {
                    throw new CommandLineException(Resources.ArgumentException_ProjectVersionRequiredWhenDirect);
                }

                string version = args[3];
                try
                {
                    // The three Version constructor failures (empty, malformed, out of range) all
                    // become the same invalid-version error.
                    mVersion = new Version(version);
                }
                catch (ArgumentException ex)
                {
                    throw new ArgumentException(Resources.ArgumentException_InvalidUpdateVersion, ex);
                }
                catch (FormatException ex)
                {
                    throw new ArgumentException(Resources.ArgumentException_InvalidUpdateVersion, ex);
                }
                catch (OverflowException ex)
                {
                    throw new ArgumentException(Resources.ArgumentException_InvalidUpdateVersion, ex);
                }

                nextIndex = 4;
            }
            else
            {
                writeLineCallback(Resources.Output_ProjectHasLinkedVersion);
                nextIndex = 3;

                // In linked mode, a fourth argument that parses as a version is an error, while
                // anything else there is accepted. For example, "/silent" fails to parse and
                // passes through, but "1.2" throws.
                bool validVersion = false;
                if (args.Length >= 4)
                {
                    try
                    {
                        Version version = new Version(args[3]);
                        validVersion = true;
                    }
                    catch (ArgumentException)
                    { }
                    catch (FormatException)
                    { }
                    catch (OverflowException)
                    { }

                    if (validVersion)
                    {
                        throw new ArgumentException(Resources.ArgumentException_CannotSpecifyVersionForLinkedProject);
                    }
                }
            }

            // Action load errors are turned into one combined exception, so the constructor never
            // completes with a project whose actions failed to load.
            if (actionErrorInfo.HasErrors)
            {
                throwReplacementException(mProject, actionErrorInfo);
            }

            // Created just before summary parsing fills them.
            mTranslatedPlainSummaryTexts = new Dictionary<string, string>();
            mTranslatedRichSummaryTexts = new Dictionary<string, string>();
            // Files are parsed in order, and each call overwrites the main summary fields, so the
            // last file decides them. Translation entries are replaced only for cultures whose
            // file exists.
            mSummaryFileNames.ForEach(parseSummaryFileName);

            // Only the project's first publish location is used; a project with none stops the
            // run.
            if (mProject.PublishLocations.Count > 0)
            {
                mPublishLocations.Add(mProject.PublishLocations[0]);
            }
            else
            {
                throw new CommandLineException("At least one publishing location must be specified, either through the command-line or using the Make Update application.");
            }
        }

        /// <summary>
        /// Walks every action list in order and gathers the error text of each action builder that
        /// reported one, then throws it all as one ArgumentException. It never returns normally.
        /// </summary>
        private static void throwReplacementException(UpdateProject project, ActionLoadErrorInfo errorInfo)
        {
            System.Text.StringBuilder errors = new System.Text.StringBuilder();
            errors.AppendLine(Resources.ActionReplacementError_Header);
            foreach (ProjectActionList actionList in project.ActionLists)
            {
                for (int i = 0; i < actionList.ActionBuilders.Count; ++i)
                {
                    string errorText = errorInfo.GetErrorText(actionList, i);
                    if (errorText != null)
                    {
                        errors.Append(errorText);
                        errors.AppendLine();
                    }
                }
            }

            throw new ArgumentException(errors.ToString());
        }

        internal bool ShowHelp
        {
            get
            {
                return mShowHelp;
            }
        }

        internal bool Silent
        {
            get { return mSilent; }
        }

        internal bool HasTargets
        {
            get { return mTargets != null; }
        }

        /// <summary>
        /// Reads the marker set by parseTargets: a non-null first element means explicit versions
        /// were listed.
        /// </summary>
        internal bool UseSpecifiedTargets
        {
            get { return (mTargets != null) && (mTargets[0] != null); }
        }

        /// <summary>
        /// A null first element means the "last update" keyword was given.
        /// </summary>
        internal bool UseLastUpdateAsTarget
        {
            get { return (mTargets != null) && (mTargets[0] == null); }
        }

        internal TargetVersion[] SpecifiedTargets
        {
            get { return mTargets; }
        }

        internal string TargetsText
        {
            get { return mTargetsText; }
        }

        internal UpdateProject Project
        {
            get { return mProject; }
        }

        internal Version UpdateVersion
        {
            get { return mVersion; }
        }

        internal bool UseSummaryText
        {
            get { return mUseSummaryText; }
        }

        internal bool UseRichSummaryText
        {
            get { return mUseRichSummaryText; }
        }

        internal string PlainSummaryText
        {
            get { return mPlainSummaryText; }
        }

        internal string RichSummaryText
        {
            get { return mRichSummaryText; }
        }

        internal Dictionary<string, string> TranslatedPlainSummaryTexts
        {
            get { return mTranslatedPlainSummaryTexts; }
        }

        internal Dictionary<string, string> TranslatedRichSummaryTexts
        {
            get { return mTranslatedRichSummaryTexts; }
        }

        /// <summary>
        /// A custom data switch either leaves a non-null string or throws while loading, so
        /// non-null means the switch was used.
        /// </summary>
        internal bool UseCustomData
        {
            get { return mCustomData != null; }
        }

        internal string CustomData
        {
            get { return mCustomData; }
        }

        internal bool UseAvailability
        {
            // Only a specified availability counts as given.
            get { return mAvailability != Availability.Unspecified; }
        }

        internal Availability Availability
        {
            get { return mAvailability; }
        }

        /// <summary>
        /// A switch given without a value still counts, because parseActionBaseDirectory stores an
        /// empty string rather than null.
        /// </summary>
        internal bool UseActionBaseDirectory
        {
            get
            {
                return mActionBaseDirectory != null;
            }
        }

        internal string ActionBaseDirectory
        {
            get
            {
                return mActionBaseDirectory;
            }
        }

        internal ForceElevationMode ForceElevationMode
        {
            get { return mForceElevationMode; }
        }

        internal List<string> AccessLists
        {
            get { return mAccessLists; }
        }

        internal string KeyPairPassword
        {
            get { return mKeyPairPassword; }
        }

        /// <summary>
        /// Built on first access, with keys that ignore case; help is registered under two names.
        /// Dictionary.Add throws on a duplicate key, so every name here must differ from the others
        /// when case is ignored.
        /// </summary>
        Dictionary<string, Action<string>> ActionTable
        {
            get
            {
                if (mActionTable == null)
                {
                    mActionTable = new Dictionary<string, Action<string>>(StringComparer.OrdinalIgnoreCase);
                    mActionTable.Add(Resources.Arg_ShowHelp, delegate (string value) { mShowHelp = true; });
                    mActionTable.Add(Resources.Arg_ShowHelp2, delegate (string value) { mShowHelp = true; });

                    mActionTable.Add(Resources.Arg_Silent, delegate (string value) { mSilent = true; });
                    mActionTable.Add(Resources.Arg_Targets, parseTargets);
                    mActionTable.Add(Resources.Arg_Summary, delegate (string value) { mSummaryFileNames.Add(value); });
                    mActionTable.Add(Resources.Arg_CustomData, parseCustomDataFileName);
                    mActionTable.Add(Resources.Arg_Availability, parseAvailability);
                    mActionTable.Add(Resources.Arg_ActionBaseDirectory, parseActionBaseDirectory);
                    mActionTable.Add("forceelevation", parseForceElevation);
                    mActionTable.Add("accessList", parseAccessList);
                    mActionTable.Add("keypairpassword", parseKeyPairPassword);
                }

                return mActionTable;
            }
        }

        internal Guid CLIToken
        {
            get
            {
                return mCLIToken;
            }
        }

        internal Guid ApplicationId
        {
            get
            {
                return mApplicationId;
            }
        }

        internal string Username
        {
            get
            {
                return mUsername;
            }
        }

        /// <summary>
        /// Builds a fresh location. When findPublishLocation finds a match, it copies the match's
        /// name, credentials and global-data flag; otherwise it returns an empty location.
        /// </summary>
        private PublishLocation createPublishLocation(string value)
        {
            PublishLocation templateLocation = findPublishLocation(value);
            PublishLocation newLocation = new PublishLocation();
            if (templateLocation != null)
            {
                newLocation.Name = templateLocation.Name;
                newLocation.SetUserName(templateLocation.GetUserName(null), null);
                newLocation.SetPassword(templateLocation.GetPassword(null), null);
                newLocation.DoNotUpdateGlobalData = templateLocation.DoNotUpdateGlobalData;
            }
            return newLocation;
        }

        /// <summary>
        /// Tries progressively looser rules and returns the first hit: name exact, name ignoring
        /// case, then name trimmed and ignoring case. The same three passes follow for the raw
        /// upload directory and then for the resolved upload directory. For example, " prod "
        /// matches a location named "Prod" only on the third pass. Returns null when nothing
        /// matches.
        /// </summary>
        private PublishLocation findPublishLocation(string value)
        {
            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (publishLocation.Name == value)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare(publishLocation.Name, value, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare((publishLocation.Name ?? string.Empty).Trim(), (value ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (publishLocation.RawUploadDirectory == value)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare(publishLocation.RawUploadDirectory, value, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare((publishLocation.RawUploadDirectory ?? string.Empty).Trim(), (value ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (publishLocation.GetUploadDirectory(mProject) == value)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare(publishLocation.GetUploadDirectory(mProject), value, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            foreach (PublishLocation publishLocation in mProject.PublishLocations)
            {
                if (string.Compare((publishLocation.GetUploadDirectory(mProject) ?? string.Empty).Trim(), (value ?? string.Empty).Trim(), StringComparison.OrdinalIgnoreCase) == 0)
                {
                    return publishLocation;
                }
            }

            return null;
        }

        /// <summary>
        /// Arguments that are not switches are ignored silently, while an unknown switch name
        /// throws. For example, "/silent" calls its handler with a null value.
        /// </summary>
        private void processOptionalArgument(string arg)
        {
            if ((arg.Length > 0) && (arg.StartsWith("/")))
            {
                string name;
                string value;
                splitArgument(arg, out name, out value);

                Action<string> action;
                if (ActionTable.TryGetValue(name, out action))
                {
                    action(value);
                    return;
                }
                else
                {
                    throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidArgument, name));
                }
            }
        }

        /// <summary>
        /// The extension decides the format: ".html" or ".htm" is rich and allowed only in projects
        /// that use rich summaries; anything else is read as plain text.
        /// </summary>
        private void parseSummaryFileName(string value)
        {
            mUseSummaryText = true;
            string extension = Path.GetExtension(value);
            mUseRichSummaryText = (string.Compare(extension, ".html", StringComparison.OrdinalIgnoreCase) == 0)
                                    || (string.Compare(extension, ".htm", StringComparison.OrdinalIgnoreCase) == 0);
            if (mUseRichSummaryText)
            {
                if (!mProject.UseRichSummaries)
                {
                    throw new ArgumentException(Resources.ArgumentException_InvalidRichSummaryForPlainProject);
                }

                // Both summary fields get set here: the compressed HTML in the return value, and
                // the extracted text through the out parameter.
                mRichSummaryText = loadRichSummary(value, Resources.ArgumentException_CannotLoadRichSummary, out mPlainSummaryText);
            }
            else
            {
                mPlainSummaryText = loadFileText(value, Resources.ArgumentException_CannotLoadSummary);
            }

            // Builds a format pattern by inserting ".{0}" before the last dot. For example,
            // "notes.html" becomes "notes.{0}.html", so culture "de-DE" looks for
            // "notes.de-DE.html". A name with no dot gets the culture appended at the end.
            string suffix = ".{0}";
            string path = value;
            int dotIndex = path.LastIndexOf('.');
            if (dotIndex >= 0)
            {
                path = path.Substring(0, dotIndex) + suffix + path.Substring(dotIndex);
            }
            else
            {
                path += suffix;
            }

            // A missing translation file is skipped, but one that exists and cannot be read fails
            // the run.
            foreach (CultureInfo cultureInfo in mProject.ExtraLanguages)
            {
                string translatedPath = string.Format(CultureInfo.InvariantCulture, path, cultureInfo.Name);
                if (File.Exists(translatedPath))
                {
                    if (mUseRichSummaryText)
                    {
                        string translatedRichSummaryText;
                        string translatedPlainSummaryText;
                        translatedRichSummaryText = loadRichSummary(translatedPath, Resources.ArgumentException_CannotLoadRichSummary, out translatedPlainSummaryText);
                        mTranslatedRichSummaryTexts[cultureInfo.Name] = translatedRichSummaryText;
                        mTranslatedPlainSummaryTexts[cultureInfo.Name] = translatedPlainSummaryText;
                    }
                    else
                    {
                        mTranslatedPlainSummaryTexts[cultureInfo.Name] = loadFileText(translatedPath, Resources.ArgumentException_CannotLoadTranslatedSummary);
                    }
                }
            }
        }

        /// <summary>
        /// Returns the file's raw bytes, gzip-compressed and base64-encoded. It also sets plainText
        /// to the document's text as Aspose.Words renders it after HTML parsing, passed through
        /// TextHelper.FixupNewLines.
        /// </summary>
        private string loadRichSummary(string fileName, string errorText, out string plainText)
        {
            try
            {
                Document doc;                                                           
                string result;                                                         

                using (Stream fileStream = File.Open(fileName, FileMode.Open, FileAccess.Read))
                {                       

                    doc = new Document(fileStream, new LoadOptions { LoadFormat = LoadFormat.Html });
                    // The stream is rewound because the document loader has read from it, and the
                    // compressed copy must start from the file's first byte.
                    fileStream.Seek(0, SeekOrigin.Begin);

                    using (MemoryStream memoryStream = new MemoryStream())
                    {
                        // leaveOpen is true so that memoryStream stays usable after the gzip
                        // stream is disposed. Disposing the gzip stream flushes its last block,
                        // which is why ToArray runs only after this using block ends.
                        using (GZipStream gzipStream = new GZipStream(memoryStream, CompressionMode.Compress, true))
                        {
                            byte[] buffer = new byte[4096];
                            int bytesRead;

                            while ((bytesRead = fileStream.Read(buffer, 0, buffer.Length)) > 0)
                            {
                                gzipStream.Write(buffer, 0, bytesRead);
                            }
                        }

                        result = Convert.ToBase64String(memoryStream.ToArray());
                    }



                }

                using (MemoryStream plainStream = new MemoryStream())
                {
                    doc.Save(plainStream, SaveFormat.Text);

                    plainText = TextHelper.FixupNewLines(System.Text.Encoding.UTF8.GetString(plainStream.ToArray()));
                }

                return result;


            }
            catch (Exception ex)
            {
                // Fatal runtime exceptions are rethrown unchanged. Any other failure, whether from
                // opening, parsing, compressing or text conversion, becomes an ArgumentException
                // naming the file.
                if (ex is OutOfMemoryException
                    || ex is StackOverflowException
                    || ex is System.Threading.ThreadAbortException)
                {
                    throw;
                }

                throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, errorText, fileName), ex);
            }
        }

        private void parseCustomDataFileName(string value)
        {
            mCustomData = loadFileText(value, Resources.ArgumentException_CannotLoadCustomData);
        }



        /// <summary>
        /// Reads the whole file. The listed file and path errors are rethrown as an
        /// ArgumentException whose message is errorText formatted with the file name; other
        /// exception types propagate unchanged. A null name, as from a switch without a value,
        /// throws ArgumentNullException, which is caught by the ArgumentException clause.
        /// </summary>
        private static string loadFileText(string fileName, string errorText)
        {
            Exception innerEx;

            try
            {
                return File.ReadAllText(fileName);
            }
            catch (ArgumentException ex)
            {
                innerEx = ex;
            }
            catch (IOException ex)
            {
                innerEx = ex;
            }
            catch (UnauthorizedAccessException ex)
            {
                innerEx = ex;
            }
            catch (NotSupportedException ex)
            {
                innerEx = ex;
            }
            catch (System.Security.SecurityException ex)
            {
                innerEx = ex;
            }

            throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, errorText, fileName), innerEx);
        }

        /// <summary>
        /// Tokens are split on comma, semicolon or space, with empty entries dropped. Example:
        /// "1.0, &gt;=2.1" gives 1.0 exact and 2.1 minimum. Each call replaces earlier targets, and
        /// the raw text is kept for output. A missing value, or one with no tokens, is a command-line
        /// error.
        /// </summary>
        private void parseTargets(string value)
        {
            string[] tokens = (value ?? string.Empty).Split(new char[] { ',', ';', ' ' }, StringSplitOptions.RemoveEmptyEntries);
            if (tokens.Length == 0)
            {
                throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidTargetVersion, value));
            }
            // The array length equals the token count, which the keyword branches below use to
            // require that a keyword stand alone.
            mTargets = new TargetVersion[tokens.Length];
            mTargetsText = value;

            for (int i = 0; i < tokens.Length; ++i)
            {
                string versionText = tokens[i];
                bool isMinimum;
                Version version = null;
                // ">", ">=" and "≥" all mark a minimum. A bare ">" leaves an empty version string,
                // which fails parsing below.
                if (versionText[0] == '>')
                {
                    if ((versionText.Length >= 2) && (versionText[1] == '='))
                    {
                        versionText = versionText.Substring(2);
                    }
                    else
                    {
                        versionText = versionText.Substring(1);
                    }

                    isMinimum = true;
                }
                else if (versionText[0] == '≥')
                {
                    versionText = versionText.Substring(1);
                    isMinimum = true;
                }
                else if (string.Compare(versionText, Resources.Target_All, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    if (mTargets.Length > 1)
                    {
                        throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_TargetMustAppearAlone, Resources.Target_All));
                    }

                    version = new Version(0, 0, 0, 0);
                    isMinimum = false;
                }
                else if (string.Compare(versionText, Resources.Target_Last, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    if (mTargets.Length > 1)
                    {
                        throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_TargetMustAppearAlone, Resources.Target_Last));
                    }

                    // The "last" keyword is stored as a null first element, and parsing stops
                    // here; HasTargets and the two Use properties read this marker.
                    mTargets[0] = null;
                    return;
                }
                else
                {
                    isMinimum = false;
                }

                if (version == null)
                {
                    try
                    {
                        version = new Version(versionText);
                    }
                    catch (ArgumentException ex)
                    {
                        throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidTargetVersion, versionText), ex);
                    }
                    catch (FormatException ex)
                    {
                        throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidTargetVersion, versionText), ex);
                    }
                    catch (OverflowException ex)
                    {
                        throw new ArgumentException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidTargetVersion, versionText), ex);
                    }
                }

                // Each token fills the slot matching its position.
                mTargets[i] = new TargetVersion(version, isMinimum);
            }
        }

        /// <summary>
        /// The normal word maps to Normal, and the limited and test words both map to Limited. A
        /// missing value or any other word throws.
        /// </summary>
        private void parseAvailability(string value)
        {
            if (string.Compare(value, Resources.Availability_Normal, StringComparison.OrdinalIgnoreCase) == 0)
            {
                mAvailability = Availability.Normal;
                return;
            }

            if ((string.Compare(value, Resources.Availability_Limited, StringComparison.OrdinalIgnoreCase) == 0)
                || (string.Compare(value, Resources.Availability_Test, StringComparison.OrdinalIgnoreCase) == 0))
            {
                mAvailability = Availability.Limited;
                return;
            }

            throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidAvailability, value));
        }

        private void parseActionBaseDirectory(string value)
        {
            mActionBaseDirectory = value ?? string.Empty;
        }

        /// <summary>
        /// The no-elevation word maps to Application, the UAC word to ApplicationElevated and the
        /// service word to Service. Anything else, including a missing value, throws.
        /// </summary>
        private void parseForceElevation(string value)
        {
            if (string.Compare(value, Resources.ForceElevation_NoElevation, StringComparison.OrdinalIgnoreCase) == 0)
            {
                mForceElevationMode = ForceElevationMode.Application;
            }
            else if (string.Compare(value, Resources.ForceElevation_Uac, StringComparison.OrdinalIgnoreCase) == 0)
            {
                mForceElevationMode = ForceElevationMode.ApplicationElevated;
            }
            else if (string.Compare(value, Resources.ForceElevation_Service, StringComparison.OrdinalIgnoreCase) == 0)
            {
                mForceElevationMode = ForceElevationMode.Service;
            }
            else
            {
                throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidForceElevation, value));
            }
        }

        private void parseKeyPairPassword(string value)
        {
            // A switch with no value sets an empty password rather than leaving it null.
            mKeyPairPassword = value ?? string.Empty;
        }

        private void parseAccessList(string value)
        {
            // Entries build up across repeated switches. Example: "'a', b;c" adds a, b and c, with
            // quotes and spaces trimmed. A switch without a value adds nothing.
            string[] emailAddresses = (value ?? string.Empty).Split(new char[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string user in emailAddresses)
            {
                // Each entry is trimmed of single quotes and spaces at both ends.
                mAccessLists.Add(user.Trim(new char[] { '\'', ' ' }));
            }
        }

        /// <summary>
        /// Splits at the first colon after the slash, so any later colons stay in the value. For
        /// example, "/name:C:\a.txt" gives name "name" and value "C:\a.txt", and "/silent" gives a
        /// null value.
        /// </summary>
        private static void splitArgument(string arg, out string name, out string value)
        {
            if ((arg.Length > 0) && (arg[0] == '/'))
            {
                int colonIndex = arg.IndexOf(':', 1);
                if (colonIndex >= 0)
                {
                    name = arg.Substring(1, colonIndex - 1);
                    value = arg.Substring(colonIndex + 1);
                    return;
                }
                else
                {
                    name = arg.Substring(1);
                    value = null;
                    return;
                }
            }
            throw new CommandLineException(string.Format(CultureInfo.CurrentCulture, Resources.ArgumentException_InvalidArgument, arg));
        }
    }
}
