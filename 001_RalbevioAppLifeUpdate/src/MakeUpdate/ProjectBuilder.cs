using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Security;
using System.Text;
using Ralbevio.AppLife.Update.MakeUpdate;
using Ralbevio.AppLife.Update.MakeUpdate.Tasks;
using CmdResources = Ralbevio.AppLife.Update.MakeUpdateCmd.Properties.Resources;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// Performs the MakeUpdate command line work to build a project.
    /// </summary>
    internal class ProjectBuilder
    {
        /// <summary>
        /// Set first from a raw scan of the arguments, then replaced by the parsed value once
        /// parsing succeeds.
        /// </summary>
        private bool mSilent;
        private bool mShownHeader;
        private int mIndentLevel;

        // Current Task State
        private bool mCurrentTaskIsHighlighted;
        /// <summary>
        /// Starts false, so indentation never applies before the first completed line.
        /// </summary>
        private bool mIsAtStartOfLine;

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectBuilder"/> class.
        /// </summary>
        internal ProjectBuilder()
        {
            this.mIndentLevel = 0;
        }

        /// <summary>
        /// Processes the arguments and starts the project building process.
        /// </summary>
        /// <param name="args">The arguments from the command line.</param>
        /// <returns>The exit code to be returned.</returns>
        internal int Process(string[] args)
        {
            // Early detection of silent param
            foreach (string expression in args)
            {
                // The silent switch is found before full parsing so that parse errors reported
                // below are already suppressed. The length check requires an exact "/" plus the
                // switch name, compared case-insensitively, so forms with a suffix or an attached
                // value do not match here.
                if (!String.IsNullOrEmpty(expression) &&
                    (expression.Length == CmdResources.Arg_Silent.Length + 1) &&            // Don't allow extra arguments
                    (expression[0] == '/') &&
                    (String.Compare(expression, 1, CmdResources.Arg_Silent, 0, CmdResources.Arg_Silent.Length, StringComparison.OrdinalIgnoreCase) == 0))
                {
                    this.mSilent = true;
                    break;
                }
            }

            int exitCode = 0;
            ArgumentData argumentData = null;
            try
            {
                // This will read all of the informational args from the user,
                // but leave all validation errors saved for later.
                argumentData = new ArgumentData(args, writeLine);

                // Override a silent build from command line
                this.mSilent = argumentData.Silent;
            }
            catch (Exception ex)
            {
                // Help is printed after the error only for CommandLineException, which marks bad
                // arguments rather than a runtime failure.
                this.showError(ex, ex is CommandLineException);
                exitCode = 1;
            }

            // argumentData is non-null only when parsing succeeded, which is exactly when exitCode
            // is still 0.
            if (exitCode == 0)
            {
                // Showing help does not end the run; a project given with the help switch is still
                // built.
                if (argumentData.ShowHelp)
                {
                    this.showHelp();
                    this.writeLine(string.Empty);
                }

                // Build
                if (argumentData.Project is not null)
                {
                    try
                    {
                        exitCode = this.buildProject(argumentData);
                    }
                    catch (Exception ex)
                    {
                        this.showError(ex, false);
                        exitCode = 1;
                    }
                }
            }

            // Returns 0 when parsing succeeded and no project was given, even if nothing was done.
            return exitCode;

        }

        /// <summary>
        /// Uses the <paramref name="data"/> to build the associated project.
        /// </summary>
        private int buildProject(ArgumentData data)
        {
            try
            {
                // This is a LOT easier if project will
                // remain in a editable state.  Ack!
                data.Project.UnsetReadOnlyRequested += this.Project_UnsetReadOnlyRequested;

                this.setProjectSettings(data);

                // Task order matters: pre-build script, version, target, build, post-build script,
                // publish. Each task reads what earlier tasks left in the shared task data.
                List<BackgroundTask> tasks = [];

                // Run PreBuild script
                if (!string.IsNullOrEmpty(data.Project.PreBuildScript))
                {
                    tasks.Add(new RunPreBuildScriptTask());
                }

                Version? updateVersion;
                // In Direct mode the version set from the arguments is passed through taskData as
                // "UpdateVersion". Otherwise SetUpdateVersionTask must work it out before the
                // build task runs.
                if (data.Project.PublishVersionMode == PublishVersionMode.Direct)
                {
                    updateVersion = data.Project.PublishVersion;
                }
                else
                {
                    updateVersion = null;
                    tasks.Add(new SetUpdateVersionTask());
                }

                if (data.Project.TargetMode == UpdateTargetMode.LastPublishedUpdate)
                {
                    // The project's publish locations are handed to the target task together with
                    // the project's test flag.
                    List<PublishLocation> publishLocations = new(data.Project.PublishLocations);
                    tasks.Add(new SetTargetToLastPublishedVersionTask(publishLocations, data.Project.IsTest));
                }

                tasks.Add(new BuildUpdateTask(
                    Program.AppDomain_AssemblyResolve,
                    data.ForceElevationMode));


                // Run PostBuild script
                if (!string.IsNullOrEmpty(data.Project.PostBuildScript))
                {
                    tasks.Add(new RunPostBuildScriptTask());
                }

                // Publish
                tasks.Add(new CLIPublishTask(
                    data.ApplicationId,
                    data.CLIToken,
                    data.Username,
                    null));


                // Stops at the first critical failure and reports it through error. The returned
                // dictionary holds whatever the tasks that ran put into it.
                Dictionary<object, object?> taskData = this.performTaskList(
                    data.Project,
                    tasks,
                    updateVersion,
                    out Exception? error,
                    data.AccessLists);


                BuiltUpdateInfo? updateInfo = null;
                byte[]? buildProjectCopy = null;
                // The log is written only when the build produced BuiltUpdateInfo. This still
                // happens when a later task such as publishing failed, because the error is
                // rethrown only after the log has been uploaded.
                if (taskData.ContainsKey("BuiltUpdateInfo"))
                {
                    updateInfo = taskData["BuiltUpdateInfo"] as BuiltUpdateInfo;
                    if (taskData.ContainsKey("ProjectCopyData"))
                    {
                        buildProjectCopy = taskData["ProjectCopyData"] as byte[];
                    }


                    // The log entry's id.
                    ProjectLogEntryId logId = new(updateInfo.Update.Version, updateInfo.Update.PostedDateUtc, updateInfo.Update.Signature);

                    // Log the results.
                    StringBuilder logResultBuffer = new();
                    // Tasks run strictly in list order and the run stops at the first critical
                    // failure. The first task still NotStarted therefore marks where execution
                    // ended, and no later task needs logging.
                    foreach (BackgroundTask task in tasks)
                    {
                        if (task.State == BackgroundTaskState.NotStarted)
                        {
                            break;
                        }

                        logResultBuffer.AppendLine(task.Name);

                        using (StringReader logReader = new(task.Log))
                        {
                            String? line;
                            while ((line = logReader.ReadLine()) is not null)
                            {
                                // Each task log line is indented by two spaces under the task
                                // name.
                                logResultBuffer.Append(' ', 2);
                                logResultBuffer.AppendLine(line);
                            }
                        }

                        if (task.Error is not null)
                        {
                            logResultBuffer.AppendLine(string.Format(
                                CultureInfo.CurrentCulture,
                                CmdResources.Log_ErrorFormat,
                                task.Error.Message));
                        }

                        if (task.State == BackgroundTaskState.Canceled)
                        {
                            logResultBuffer.AppendLine(CmdResources.OperationCanceledByUser);
                        }
                        else if ((task.State == BackgroundTaskState.Failed) && (task.Error is null))
                        {
                            logResultBuffer.AppendLine(CmdResources.Log_Error);
                        }
                    }

                    // The project is saved before its log file is appended to and the project is
                    // closed.
                    data.Project.EnsureSaved();

                    if (data.Project.LogFile is not null)
                    {
                        data.Project.LogFile.AppendUpdateLog(logId, logResultBuffer.ToString(), buildProjectCopy);

                        // The log file path is the project save location with "l" appended, for
                        // example "App.aup" becomes "App.aupl".
                        string zipPath = data.Project.SaveLocation + "l";

                        // The project is closed before the log is uploaded and before both files
                        // are deleted.
                        data.Project.CloseFile();
                        
                        ServerLoginManager.BuilderServer = new AppLifeServer(ServerLoginManager.PUBLISHLOCATION, UserPreferences.GetUserPreferences().WebProxy);
                        ServerLoginManager.BuilderServer.SaveProjectLogForCLI(data.ApplicationId, data.Username, data.CLIToken, zipPath);

                        try
                        {
                            File.Delete(zipPath);
                            // Trimming the appended "l" gives the save location back, so the
                            // project file is deleted along with its log after upload. Failures to
                            // delete are ignored.
                            File.Delete(zipPath.TrimEnd('l'));
                        }
                        catch (Exception) { }
                    }
                }

                // The error is raised only after logging and upload, so a failed build still
                // leaves an uploaded log. Process catches it, prints it without help and returns
                // exit code 1.
                if (error is not null)
                {
                    // Here an XmlSyntaxException is taken to mean the key pair password was wrong,
                    // so a hint is printed before the error.
                    if (error is XmlSyntaxException)
                    {
                        this.writeLine("Verify Key Pair Password.");
                    }

                    // Re-throw the error so we can display it in the command line error handling
                    throw error;
                }

                return 0;
            }
            finally
            {
                // We must be sure to remove the requested handler
                // so that we don't have a memory leak.
                data.Project.UnsetReadOnlyRequested -= this.Project_UnsetReadOnlyRequested;
            }
        }

        /// <summary>
        /// Any request to lift read-only status is refused silently, so the project stays editable
        /// throughout the build.
        /// </summary>
        private void Project_UnsetReadOnlyRequested(object? sender, CancelEventArgs e)
        {
            // This should never happen in the command line version
            // because it never opens the project.  Just in case we'll
            // cancel silently
            e.Cancel = true;
        }
        
        private void setProjectSettings(ArgumentData data)
        {
            // Only the fact that a password is set is echoed; the password itself is never
            // printed.
            if (!string.IsNullOrEmpty(data.Project.KeyPairPassword))
            {
                this.writeLine("Set Key Pair Password to *********");
            }

            // First we just need to update all the project settings based upon the commandline.
            // After we save the project we deal with the actual publish-modifications.
            // It's possible these may be saved differently.  But for now it's code that can be
            // sort of reused and the partition makes it easy to just move it to the proper
            // place in actual commandline building.


            // Version
            if (data.Project.PublishVersionMode == PublishVersionMode.Direct)
            {
                // The argument version is applied only in Direct mode. In other modes the
                // project's version setting is left as it is.
                data.Project.PublishVersion = data.UpdateVersion;
                this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_Version, data.UpdateVersion));
            }

            // Summary
            if (data.UseSummaryText)
            {
                data.Project.CurrentPlainSummary = data.PlainSummaryText;

                if (data.Project.UseRichSummaries)
                {
                    if (data.UseRichSummaryText)
                    {
                        data.Project.CurrentRichSummary = data.RichSummaryText;
                    }
                    else
                    {
                        // When rich summaries are enabled but no rich text was given, any existing
                        // rich summary is cleared rather than kept.
                        data.Project.CurrentRichSummary = string.Empty;
                    }

                    this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_RichSummaryText, data.PlainSummaryText));
                }
                else
                {
                    this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_SummaryText, data.PlainSummaryText));
                }

                if (data.Project.UseRichSummaries)
                {
                    if (data.UseRichSummaryText)
                    {
                        // Every extra language is overwritten. A language with no text in the
                        // arguments gets an empty summary, not the project's previous one.
                        foreach (CultureInfo culture in data.Project.ExtraLanguages)
                        {
                            if (data.TranslatedPlainSummaryTexts.ContainsKey(culture.Name))
                            {
                                data.Project.TranslatedPlainSummaryTexts[culture.Name] = data.TranslatedPlainSummaryTexts[culture.Name];
                            }
                            else
                            {
                                // No translation text exists
                                data.Project.TranslatedPlainSummaryTexts[culture.Name] = string.Empty;
                            }

                            if (data.TranslatedRichSummaryTexts.ContainsKey(culture.Name))
                            {
                                data.Project.TranslatedRichSummaries[culture.Name] = data.TranslatedRichSummaryTexts[culture.Name];
                            }
                            else
                            {
                                // No translation text exists
                                data.Project.TranslatedRichSummaries[culture.Name] = string.Empty;
                            }

                            this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_TranslatedRichSummaryText, culture.Name, data.Project.TranslatedPlainSummaryTexts[culture.Name]));
                        }
                    }
                    else
                    {
                        foreach (CultureInfo culture in data.Project.ExtraLanguages)
                        {
                            if (data.TranslatedPlainSummaryTexts.ContainsKey(culture.Name))
                            {
                                data.Project.TranslatedPlainSummaryTexts[culture.Name] = data.TranslatedPlainSummaryTexts[culture.Name];
                            }
                            else
                            {
                                // No translation text exists
                                data.Project.TranslatedPlainSummaryTexts[culture.Name] = string.Empty;
                            }

                            data.Project.TranslatedRichSummaries[culture.Name] = string.Empty;

                            this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_TranslatedSummaryText, culture.Name, data.Project.TranslatedPlainSummaryTexts[culture.Name]));
                        }
                    }
                }
                else
                {
                    foreach (CultureInfo culture in data.Project.ExtraLanguages)
                    {
                        if (data.TranslatedPlainSummaryTexts.ContainsKey(culture.Name))
                        {
                            data.Project.TranslatedPlainSummaryTexts[culture.Name] = data.TranslatedPlainSummaryTexts[culture.Name];
                        }
                        else
                        {
                            // No translation text exists
                            data.Project.TranslatedPlainSummaryTexts[culture.Name] = string.Empty;
                        }

                        this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_TranslatedSummaryText, culture.Name, data.Project.TranslatedPlainSummaryTexts[culture.Name]));
                    }
                }
            }
            
            // Custom Data
            if (data.UseCustomData)
            {
                data.Project.CurrentCustomData = data.CustomData;
                this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_CustomData, data.CustomData));
            }
            

            // Force Elevation
            if (data.ForceElevationMode == ForceElevationMode.Application)
            {
                this.writeLine(CmdResources.ForceElevationLog_None);
            }
            else if (data.ForceElevationMode == ForceElevationMode.ApplicationElevated)
            {
                this.writeLine(CmdResources.ForceElevationLog_Uac);
            }
            else if (data.ForceElevationMode == ForceElevationMode.Service)
            {
                this.writeLine(CmdResources.ForceElevationLog_Service);
            }


            // Test
            if (data.UseAvailability)
            {
                // Only Limited makes the update a test. Normal and Unspecified both clear the
                // flag, but Unspecified prints no setting line.
                data.Project.IsTest = (data.Availability == Availability.Limited);

                if (data.Availability == Availability.Normal)
                {
                    this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_Availability, CmdResources.Availability_Normal_Output));
                }
                else if (data.Availability == Availability.Limited)
                {
                    this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_Availability, CmdResources.Availability_Test_Output));
                }
            }


            // Target
            if (data.UseSpecifiedTargets)
            {
                // Explicit targets take precedence over the last-published-update option and
                // replace the whole target list.
                data.Project.TargetMode = UpdateTargetMode.Other;
                data.Project.Targets.Clear();

                foreach (TargetVersion targetVersion in data.SpecifiedTargets)
                {
                    data.Project.Targets.Add(targetVersion);
                }

                this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_Targets, data.TargetsText));

                foreach (TargetVersion targetVersion in data.SpecifiedTargets)
                {
                    this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_Target, targetVersion.Text));
                }
            }
            else if (data.UseLastUpdateAsTarget)
            {
                data.Project.TargetMode = UpdateTargetMode.LastPublishedUpdate;
                this.writeLine(CmdResources.SetProperty_LastPublishedUpdateTarget);
            }
            
            // Action BaseDirectory
            if (data.UseActionBaseDirectory)
            {
                data.Project.ActionBaseDirectory = data.ActionBaseDirectory;
                this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.SetProperty_ActionBaseDirectory, data.ActionBaseDirectory));
            }


            // A blank line separates the settings echo from the task output.
            this.writeLine();
        }

        /// <summary>
        /// Performs the <paramref name="tasks"/>.
        /// </summary>
        /// <param name="project">The project to be built.</param>
        /// <param name="tasks">The tasks to be performed.</param>
        /// <param name="setUpdateVersion">An optional preset update version.</param>
        /// <param name="error">The error of the critical task that failed, if any.</param>
        /// <param name="accessLists">The access lists passed on to the tasks, if any.</param>
        private Dictionary<object, object?> performTaskList(
            UpdateProject project,
            IList<BackgroundTask> tasks,
            Version? setUpdateVersion,
            out Exception? error,
            List<string> accessLists)
        {
            error = null;
            Dictionary<object, object?> taskData = [];
            // Tasks can read this flag to tell a command-line build from an interactive one.
            taskData.Add("IsCLIBuild", true);

            // The access lists key is added only when lists were given, so tasks must allow for it
            // being absent.
            if (accessLists is not null)
            {
                taskData.Add("AccessLists", accessLists);
            }

            // If a preset version was given
            // it should be passed
            if (setUpdateVersion is not null)
            {
                taskData["UpdateVersion"] = setUpdateVersion;
            }

            BackgroundThreadManager threadManager = new();
            
            BackgroundTaskLogger logger = new(null);

            try
            {
                logger.LineWritten += this.log_LineWritten;

                foreach (BackgroundTask task in tasks)
                {
                    this.hookTask(task);

                    bool success = task.PerformNonInteractive(threadManager, project, taskData, logger);

                    if (task.Error is not null)
                    {
                        logger.WriteLine("ERROR: " + task.Error.Message);
                    }
                    
                    // Determine if task failed
                    if (!success && task.IsCritical)
                    {
                        // It failed...

                        if (task.Error is not null)
                        {
                            error = task.Error;
                        }
                        else
                        {
                            // A critical failure always yields a non-null error, even when the
                            // task recorded no exception.
                            error = new InvalidOperationException("A task failed.");
                        }
                        
                        // Returning early leaves every remaining task in the NotStarted state,
                        // which the log loop in buildProject relies on.
                        return taskData;

                    }
                    else
                    {
                        this.unhookTask(task);
                    }
                }

                return taskData;
            }
            finally
            {
                // The logger handler is removed on every exit path, including a thrown exception.
                logger.LineWritten -= this.log_LineWritten;
            }
        }

        private void log_LineWritten(object? sender, WriteOutputTextEventArgs e)
        {
            if (this.mCurrentTaskIsHighlighted)
            {
                // Lines from a highlighted task are wrapped in double asterisks, for example
                // "**Done**".
                this.writeLine( string.Format(CultureInfo.CurrentCulture, "**{0}**", e.Message));
            }
            else
            {
                this.writeLine(e.Message);
            }
        }

        private void hookTask(BackgroundTask task)
        {
            this.mCurrentTaskIsHighlighted = task.Highlight;
            task.SubTaskStarting += this.task_SubTaskStarting;
            task.SubTaskFinished += this.task_SubTaskFinished;
        }

        private void unhookTask(BackgroundTask task)
        {
            this.mCurrentTaskIsHighlighted = false;
            task.SubTaskStarting -= this.task_SubTaskStarting;
            task.SubTaskFinished -= this.task_SubTaskFinished;
        }

        private void task_SubTaskFinished(object? sender, SubTaskEventArgs e)
        {
            this.unhookTask(e.SubTask);
            // When a subtask finishes, highlighting returns to the parent task's setting, so
            // nested tasks do not leave their own setting behind.
            this.mCurrentTaskIsHighlighted = e.ParentTask.Highlight;
        }

        private void task_SubTaskStarting(object? sender, SubTaskEventArgs e)
        {
            this.hookTask(e.SubTask);
        }

        private void showError(Exception ex, bool showHelpAfter)
        {
            this.writeLine();

            int indentLevel = 1;
            this.writeLine(string.Format(CultureInfo.CurrentCulture, CmdResources.Error, ex.Message));
            ex = ex.InnerException;

            while (ex is not null)
            {
                // Each inner exception is indented two more spaces than the one before: the first
                // inner message gets 2 spaces, the next 4.
                this.write(new string(' ', indentLevel * 2));
                this.writeLine(ex.Message);
                ex = ex.InnerException;
                indentLevel++;
            }

            this.writeLine();

            if (showHelpAfter)
            {
                this.showHelp();
            }
        }

        private void showHelp()
        {
            this.writeLine(CmdResources.Output_Help);
        }

        private void ensureHeader()
        {
            // The header is printed once, just before the first output. In silent mode it is never
            // printed.
            if (!this.mShownHeader)
            {
                this.mShownHeader = true;
                this.writeLine(CmdResources.Output_First);
            }
        }


        /// <summary>
        /// writes a string on the current line.
        /// </summary>
        private void write(string text)
        {
            // Silent mode suppresses all output, including the header.
            if (this.mSilent) return;

            this.ensureHeader();

            Console.Write(text);
        }

        /// <summary>
        /// writes a blank line.
        /// </summary>
        private void writeLine()
        {
            if (this.mSilent) return;

            this.ensureHeader();
            this.handleStartOfLine();
            Console.WriteLine();
        }

        /// <summary>
        /// Write a line to the command line
        /// </summary>
        /// <param name="text"></param>
        private void writeLine(string text)
        {
            if (this.mSilent) return;

            this.ensureHeader();
            this.handleStartOfLine();
            Console.WriteLine(text);

            // Only writeLine(string) marks the cursor as being at the start of a line. write and
            // the blank writeLine leave that flag unchanged.
            this.mIsAtStartOfLine = true;
        }

        private void handleStartOfLine()
        {
            // Indentation is two spaces per level and is applied once per line, only when the
            // indent level is above zero.
            if ((this.mIndentLevel > 0) && this.mIsAtStartOfLine)
            {
                Console.Write(new string(' ', this.mIndentLevel * 2));
                this.mIsAtStartOfLine = false;
            }
        }
    }



    /// <summary>
    /// An exception that can be thrown when the command line terminates.
    /// </summary>
    [Serializable]
    internal class CommandLineException : Exception
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="CommandLineException"/> class.
        /// </summary>
        public CommandLineException()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CommandLineException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        public CommandLineException(string message) : base(message)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CommandLineException"/> class.
        /// </summary>
        /// <param name="message">The message.</param>
        /// <param name="ex">The exception.</param>
        public CommandLineException(string message, Exception ex) : base(message, ex)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CommandLineException"/> class.
        /// </summary>
        /// <param name="info">The information.</param>
        /// <param name="context">The context.</param>
        protected CommandLineException(
            System.Runtime.Serialization.SerializationInfo info,
            System.Runtime.Serialization.StreamingContext context) : base(info, context)
        {
        }
    }
}
