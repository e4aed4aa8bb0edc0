/*
 * These tasks share one taskData dictionary through which each passes results to the next.
 * SetUpdateVersionTask stores "UpdateVersion". SetTargetToLastPublishedVersionTask replaces the
 * project's targets. BuildUpdateTask reads "UpdateVersion" and stores "BuiltUpdateInfo" and
 * "ProjectCopyData". CLIPublishTask reads "BuiltUpdateInfo" and an optional "AccessLists". A task
 * whose required key was never set fails with KeyNotFoundException, so building must come after
 * the version is set and publishing after building. RunScriptTask's subclasses run the project's
 * pre- and post-build scripts through the platform shell.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;

namespace Ralbevio.AppLife.Update.MakeUpdate.Tasks
{
    /// <summary>
    /// Runs a script of the project in the platform's shell (sh, or cmd on Windows), in the action
    /// base directory. Its output goes to the log; a non-zero exit code fails the task.
    /// </summary>
    internal abstract class RunScriptTask : BackgroundTask
    {
        protected RunScriptTask(string name) : base(name)
        {
        }

        /// <summary>
        /// Returns the script text to run; the two subclasses return the project's pre-build and
        /// post-build script.
        /// </summary>
        protected abstract string getScript(UpdateProject project);

        protected override void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            // Win32NT selects cmd and a .cmd file; any other platform uses sh and a .sh file.
            bool windows = Environment.OSVersion.Platform == PlatformID.Win32NT;
            // A new GUID name per run keeps runs from overwriting each other's script, and the
            // extension lets cmd run the file as a batch script.
            string scriptFile = Path.Combine(Path.GetTempPath(), Guid.NewGuid() + (windows ? ".cmd" : ".sh"));
            File.WriteAllText(scriptFile, getScript(project));
            try
            {
                // The path is quoted so a temp path with spaces stays one argument; /c makes cmd
                // run the file and then exit.
                ProcessStartInfo startInfo = new(windows ? "cmd.exe" : "sh", (windows ? "/c \"" : "\"") + scriptFile + "\"")
                {
                    UseShellExecute = false,
                    RedirectStandardOutput = true,
                    RedirectStandardError = true,
                    WorkingDirectory = string.IsNullOrEmpty(project.ActionBaseDirectory) ? Environment.CurrentDirectory : project.ActionBaseDirectory,
                };
                using Process process = Process.Start(startInfo);
                // Handlers are attached before BeginOutputReadLine so no early line is missed; a
                // null Data marks the end of that stream.
                process.OutputDataReceived += (sender, e) => { if (e.Data is not null) logger.WriteLine(e.Data); };
                process.ErrorDataReceived += (sender, e) => { if (e.Data is not null) logger.WriteLine(e.Data); };
                // Reading both streams asynchronously keeps a full stdout or stderr pipe from
                // blocking the script.
                process.BeginOutputReadLine();
                process.BeginErrorReadLine();
                // The parameterless WaitForExit also waits until the redirected output has been
                // fully read, so every line is logged before the exit code is checked.
                process.WaitForExit();
                if (process.ExitCode != 0)
                {
                    throw new InvalidOperationException(Name + ": the script exited with code " + process.ExitCode + ".");
                }
            }
            finally
            {
                // Runs on success, on a non-zero exit and when the process fails to start, so the
                // temp script never stays behind.
                File.Delete(scriptFile);
            }
        }
    }

    internal class RunPreBuildScriptTask : RunScriptTask
    {
        internal RunPreBuildScriptTask() : base("Run pre-build script")
        {
        }

        protected override string getScript(UpdateProject project) => project.PreBuildScript;
    }

    internal class RunPostBuildScriptTask : RunScriptTask
    {
        internal RunPostBuildScriptTask() : base("Run post-build script")
        {
        }

        protected override string getScript(UpdateProject project) => project.PostBuildScript;
    }

    /// <summary>For a linked project: the version of the file it links becomes taskData["UpdateVersion"].</summary>
    internal class SetUpdateVersionTask : BackgroundTask
    {
        internal SetUpdateVersionTask() : base("Set update version")
        {
        }

        protected override void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            // GetAssemblyName reads the version from the file's assembly metadata and throws if
            // the file is not an assembly; a null ActionBaseDirectory leaves VersionFile relative
            // to the current directory.
            Version version = AssemblyName.GetAssemblyName(Path.Combine(project.ActionBaseDirectory ?? string.Empty, project.VersionFile)).Version;
            taskData["UpdateVersion"] = version;
            logger.WriteLine("Update version: " + version);
        }
    }

    /// <summary>Makes the newest update published to the given locations the project's one target.</summary>
    internal class SetTargetToLastPublishedVersionTask : BackgroundTask
    {
        private readonly List<PublishLocation> mPublishLocations;
        /// <summary>
        /// When true, test updates also count when picking the newest version.
        /// </summary>
        private readonly bool mIsTest;

        /// <param name="isTest">When false, test (limited) updates are passed over.</param>
        internal SetTargetToLastPublishedVersionTask(List<PublishLocation> publishLocations, bool isTest) : base("Set target to last published update")
        {
            mPublishLocations = publishLocations;
            mIsTest = isTest;
        }

        protected override void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            // Collects versions from every location's update list; an empty result ends as null,
            // which the ?? turns into an error. Example: with 1.1 normal and 1.2 test published
            // and mIsTest false, the target becomes 1.1.
            Version last = mPublishLocations
                .SelectMany(location => UpdateList.Read(location.GetUploadDirectory(project)).Updates)
                .Where(update => mIsTest || !update.IsTest)
                .Select(update => update.Version).DefaultIfEmpty().Max()
                ?? throw new InvalidOperationException("No published update was found to target.");
            // Clearing first leaves the new version as the project's only target.
            project.Targets.Clear();
            project.Targets.Add(new TargetVersion(last, false));
            logger.WriteLine("Target: " + last);
        }
    }

    /// <summary>The update that <see cref="BuildUpdateTask"/> built, and its package.</summary>
    internal class BuiltUpdateInfo
    {
        internal BuiltUpdateInfo(UpdateInfo update, byte[] package)
        {
            Update = update;
            Package = package;
        }

        internal UpdateInfo Update { get; }

        internal byte[] Package { get; }
    }

    /// <summary>
    /// Builds the update of version taskData["UpdateVersion"]: the package of the action lists'
    /// work, signed with the project's key pair, and its description. Puts "BuiltUpdateInfo" and
    /// "ProjectCopyData" (the saved project's bytes) into the task data.
    /// </summary>
    internal class BuildUpdateTask : BackgroundTask
    {
        private readonly ResolveEventHandler mResolver;
        private readonly ForceElevationMode mForceElevationMode;

        internal BuildUpdateTask(ResolveEventHandler resolver, ForceElevationMode forceElevationMode) : base("Build update")
        {
            mResolver = resolver;
            mForceElevationMode = forceElevationMode;
        }

        protected override void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            // The resolver is attached only for the build and removed in finally even on failure,
            // so repeated builds never stack handlers.
            AppDomain.CurrentDomain.AssemblyResolve += mResolver;
            try
            {
                // Throws KeyNotFoundException when no earlier task stored the version.
                Version version = (Version)taskData["UpdateVersion"];
                // Actions from all lists, in list order, go into one package built relative to the
                // action base directory.
                byte[] package = UpdatePackage.Build(project.ActionLists.SelectMany(list => list.ActionBuilders).Select(builder => builder.Action), project.ActionBaseDirectory ?? string.Empty);
                using RSACryptoServiceProvider rsa = new();
                // FromXmlString needs the RSA key XML; a missing key pair fails here before
                // anything is signed.
                rsa.FromXmlString(project.KeyPair ?? throw new InvalidOperationException("The project has no key pair to sign the update with."));
                // The signature covers the exact package bytes hashed with SHA-256. The package
                // name is the version plus ".zip", so version 1.2 gives "1.2.zip". Each translated
                // plain summary gets the rich text of the same language, or null when there is
                // none.
                UpdateInfo update = new()
                {
                    Version = version,
                    PostedDateUtc = DateTime.UtcNow,
                    Signature = Convert.ToBase64String(rsa.SignData(package, "SHA256")),
                    Package = version + ".zip",
                    IsTest = project.IsTest,
                    ElevationMode = mForceElevationMode,
                    Targets = project.Targets.ToList(),
                    Summary = project.CurrentPlainSummary,
                    RichSummary = project.CurrentRichSummary,
                    CustomData = project.CurrentCustomData,
                    TranslatedSummaries = project.TranslatedPlainSummaryTexts.Select(p => new TranslatedSummary
                    {
                        Language = p.Key,
                        Text = p.Value,
                        RichText = project.TranslatedRichSummaries.TryGetValue(p.Key, out string rich) ? rich : null,
                    }).ToList(),
                };

                // Saving writes the current targets and translated summaries into the file before
                // its bytes are read. If the read-only prompt is cancelled, the copy is the file
                // as it already was on disk.
                project.EnsureSaved();
                taskData["BuiltUpdateInfo"] = new BuiltUpdateInfo(update, package);
                taskData["ProjectCopyData"] = File.ReadAllBytes(project.SaveLocation);
                logger.WriteLine("Built update " + version + " (" + package.Length + " bytes).");
            }
            finally
            {
                AppDomain.CurrentDomain.AssemblyResolve -= mResolver;
            }
        }
    }

    /// <summary>Publishes the built update, with taskData["AccessLists"] when given, to the application on the server.</summary>
    internal class CLIPublishTask : BackgroundTask
    {
        private readonly Guid mApplicationId;
        private readonly Guid mToken;
        private readonly string mUser;
        /// <summary>
        /// Null selects ServerLoginManager.BuilderServer when publishing.
        /// </summary>
        private readonly AppLifeServer mServer;

        /// <param name="server">The server; null for <see cref="ServerLoginManager.BuilderServer"/>.</param>
        internal CLIPublishTask(Guid applicationId, Guid token, string user, AppLifeServer server) : base("Publish update")
        {
            mApplicationId = applicationId;
            mToken = token;
            mUser = user;
            mServer = server;
        }

        protected override void perform(UpdateProject project, Dictionary<object, object?> taskData, BackgroundTaskLogger logger)
        {
            // Throws KeyNotFoundException unless BuildUpdateTask has already run with this
            // taskData.
            BuiltUpdateInfo built = (BuiltUpdateInfo)taskData["BuiltUpdateInfo"];
            // Missing access lists publish with an empty list.
            List<string> accessLists = taskData.TryGetValue("AccessLists", out object? lists) ? (List<string>)lists : [];
            (mServer ?? ServerLoginManager.BuilderServer).PublishUpdateForCLI(mApplicationId, mUser, mToken, built, accessLists);
            logger.WriteLine("Published update " + built.Update.Version + ".");
        }
    }
}
