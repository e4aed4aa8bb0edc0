/*
 * Exercises whole build-and-publish runs. Each test puts an update project on the shared local
 * server and drives the command-line processing through ServerFixture.Build. It then reads back
 * what the server stored: the published update list, the packages under Updates, the access files
 * and the uploaded log. The folder from NewFolder holds app.txt and serves as the action base
 * directory. It also holds the summary, custom data and version files that the switches point at.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using Ralbevio.AppLife.Update;
using Xunit;

namespace MakeUpdateCmd.Tests
{
    public class BuildTests : IClassFixture<ServerFixture>
    {
        private const string Files = ServerFixture.Files;
        private readonly ServerFixture mServer;
        /// <summary>
        /// xUnit builds a new instance for each test, so every test gets its own folder while the
        /// server fixture is shared by the whole class.
        /// </summary>
        private readonly string mFolder = ServerFixture.NewFolder();

        public BuildTests(ServerFixture server)
        {
            mServer = server;
        }

        [Fact]
        public void BuildPublishesASignedUpdateCarryingTheProjectsFiles()
        {
            // The post-build script prints "built " followed by the contents of app.txt, so the
            // output "built new file" shows that the script ran with the action base directory
            // holding app.txt.
            Guid app = mServer.Put(Files + "<Summary>Fixes</Summary><Target Version='1.0' Minimum='true'/><PostBuildScript>echo built $(cat app.txt)</PostBuildScript>");

            var (exitCode, output) = ServerFixture.Build(app, "1.1", "/actionbasedirectory:" + mFolder);

            Assert.Equal(0, exitCode);
            Assert.Contains("built new file", output);
            UpdateInfo update = Assert.Single(published(app).Updates);
            Assert.Equal(new Version(1, 1), update.Version);
            Assert.Equal("Fixes", update.Summary);
            // The target 1.0 with Minimum='true' is shown as "≥1.0".
            Assert.Equal("≥1.0", Assert.Single(update.Targets).Text);
            Assert.False(update.IsTest);
            byte[] package = File.ReadAllBytes(Path.Combine(updates(app), update.Package));
            // The signature is checked against the public half of the key pair that Put stored in
            // the project.
            Assert.True(update.IsSignedPackage(package, mServer.PublicKey));
            using ZipArchive zip = new(new MemoryStream(package));
            // The ReplaceFilesAction puts app.txt into the package under the "0/" entry prefix.
            Assert.Equal("new file", new StreamReader(zip.GetEntry("0/app.txt").Open()).ReadToEnd());
        }

        [Fact]
        public void EverySwitchIsAppliedAndEchoed()
        {
            Guid app = mServer.Put(Files + "<UseRichSummaries>true</UseRichSummaries><Language>de-DE</Language>");
            File.WriteAllText(Path.Combine(mFolder, "notes.html"), "<html><body><p>Fixes &amp; more</p></body></html>");
            // Because the project language is de-DE, the build also reads this file and publishes
            // it as the translated summary.
            File.WriteAllText(Path.Combine(mFolder, "notes.de-DE.html"), "<p>Korrekturen</p>");
            File.WriteAllText(Path.Combine(mFolder, "data.txt"), "custom");

            // The switches map as follows: "limited" gives IsTest true, "uac" gives
            // ApplicationElevated, and the access list "'bob', carol" loses its quotes and spaces.
            var (exitCode, output) = ServerFixture.Build(app, "1.2", "/summary:" + Path.Combine(mFolder, "notes.html"), "/customdata:" + Path.Combine(mFolder, "data.txt"),
                "/targets:1.0,>=1.1", "/availability:limited", "/actionbasedirectory:" + mFolder, "/forceelevation:uac", "/accessList:'bob', carol");

            Assert.Equal(0, exitCode);
            foreach (string line in new[] { "Set update version to 1.2", "Set rich summary text to Fixes & more", "Set de-DE rich summary text to Korrekturen",
                "Set custom data to custom", "Set force elevation to UAC", "Set availability to Limited (test)", "Set targets to 1.0,>=1.1",
                "  Target: 1.0", "  Target: ≥1.1", "Set action base directory to " + mFolder })
            {
                // Appending the newline makes each expected echo end exactly where the output line
                // ends.
                Assert.Contains(line + Environment.NewLine, output);
            }

            UpdateInfo update = Assert.Single(published(app).Updates);
            Assert.Equal("Fixes & more", update.Summary);
            // RichSummary holds base64 of the gzipped HTML, which keeps the original markup.
            using (GZipStream rich = new(new MemoryStream(Convert.FromBase64String(update.RichSummary)), CompressionMode.Decompress))
            {
                Assert.Contains("<p>Fixes &amp; more</p>", new StreamReader(rich).ReadToEnd());
            }

            TranslatedSummary german = Assert.Single(update.TranslatedSummaries);
            Assert.Equal(("de-DE", "Korrekturen"), (german.Language, german.Text));
            Assert.NotEmpty(german.RichText);
            Assert.Equal("custom", update.CustomData);
            Assert.Equal(new[] { "1.0", "≥1.1" }, update.Targets.Select(t => t.Text));
            Assert.True(update.IsTest);
            Assert.Equal(ForceElevationMode.ApplicationElevated, update.ElevationMode);
            Assert.Equal("bob\ncarol", File.ReadAllText(Path.Combine(mServer.Data, app.ToString(), "1.2.access")));
        }

        [Fact]
        public void PlainSummaryAllTargetsAndNormalAvailabilityClearATestProject()
        {
            // The project starts as a test update, so the switches below must clear IsTest.
            Guid app = mServer.Put(Files + "<IsTest>true</IsTest><Language>fr-FR</Language><ActionBaseDirectory>" + mFolder + "</ActionBaseDirectory>");
            File.WriteAllText(Path.Combine(mFolder, "notes.txt"), "Plain");
            File.WriteAllText(Path.Combine(mFolder, "notes.fr-FR.txt"), "Simple");

            var (exitCode, output) = ServerFixture.Build(app, "1.0", "/summary:" + Path.Combine(mFolder, "notes.txt"), "/targets:all", "/availability:normal", "/forceelevation:noelevation");

            Assert.Equal(0, exitCode);
            Assert.Contains("Set summary text to Plain", output);
            Assert.Contains("Set fr-FR summary text to Simple", output);
            Assert.Contains("Set availability to Normal", output);
            Assert.Contains("Set force elevation to no elevation", output);
            UpdateInfo update = Assert.Single(published(app).Updates);
            Assert.False(update.IsTest);
            Assert.Equal("All versions", Assert.Single(update.Targets).Text);
            Assert.Equal("Simple", Assert.Single(update.TranslatedSummaries).Text);
        }

        [Fact]
        public void LastTargetIsTheLastPublishedUpdateAndSilentPrintsNothing()
        {
            Guid app = mServer.Put(Files + "<ActionBaseDirectory>" + mFolder + "</ActionBaseDirectory>");
            // The 0.9 build is only a test update, so the next "/targets:last" finds nothing to
            // target and fails. The silent 1.0 build then becomes the last published update, and
            // 1.1 targets it.
            Assert.Equal(0, ServerFixture.Build(app, "0.9", "/availability:test").ExitCode);
            var (failedExitCode, failedOutput) = ServerFixture.Build(app, "1.0", "/targets:last");
            Assert.Equal(1, failedExitCode);
            Assert.Contains("ERROR: No published update was found to target.", failedOutput);
            Assert.Equal((0, string.Empty), ServerFixture.Build(app, "1.0", "/silent"));

            var (exitCode, output) = ServerFixture.Build(app, "1.1", "/targets:last");

            Assert.Equal(0, exitCode);
            Assert.Contains("Set target to the last published update", output);
            Assert.Equal("1.0", Assert.Single(published(app).Updates.Single(u => u.Version == new Version(1, 1)).Targets).Text);
        }

        [Fact]
        public void CustomActionTravelsWithItsAssembly()
        {
            // The test assembly is copied into CustomActions next to the running code, so the
            // build can resolve the MakeUpdateCmd.Tests.MarkerAction type.
            string customActions = Directory.CreateDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CustomActions")).FullName;
            File.Copy(GetType().Assembly.Location, Path.Combine(customActions, "Marker.dll"), true);
            Guid app = mServer.Put("<ActionList Name='Main'><Action Type='MakeUpdateCmd.Tests.MarkerAction'><Setting Name='Text'>custom</Setting></Action></ActionList>");

            Assert.Equal(0, ServerFixture.Build(app, "1.0").ExitCode);

            // Applying the package runs the action, so marker.txt shows that the action and its
            // setting travelled in the package.
            UpdatePackage.Apply(Path.Combine(updates(app), "1.0.zip"), mFolder);
            Assert.Equal("custom", File.ReadAllText(Path.Combine(mFolder, "marker.txt")));
        }

        [Fact]
        public void LinkedProjectTakesTheVersionOfItsFile()
        {
            // In Linked mode the version comes from VersionFile, so no version argument is passed
            // and the expected version is lib.dll's assembly version.
            File.Copy(typeof(UpdateInfo).Assembly.Location, Path.Combine(mFolder, "lib.dll"));
            Guid app = mServer.Put(Files + "<PublishVersionMode>Linked</PublishVersionMode><VersionFile>lib.dll</VersionFile><ActionBaseDirectory>" + mFolder + "</ActionBaseDirectory>");

            var (exitCode, output) = ServerFixture.Build(app);

            Assert.Equal(0, exitCode);
            Assert.Contains("Update version: " + typeof(UpdateInfo).Assembly.GetName().Version, output);
            Assert.Equal(typeof(UpdateInfo).Assembly.GetName().Version, Assert.Single(published(app).Updates).Version);
        }

        [Fact]
        public void LogOfTheRunIsUploadedAndTheLocalFilesDeleted()
        {
            Guid app = mServer.Put(Files + "<ActionBaseDirectory>" + mFolder + "</ActionBaseDirectory>");

            Assert.Equal(0, ServerFixture.Build(app, "1.0").ExitCode);
            Assert.Equal(0, ServerFixture.Build(app, "1.1").ExitCode);

            // The log holds the 1.0 build as well as the 1.1 publish, so the second run added to
            // the log that the first run had uploaded.
            string log = uploadedLog(app);
            Assert.Contains("Build update" + Environment.NewLine + "  Built update 1.0", log);
            Assert.Contains("Publish update" + Environment.NewLine + "  Published update 1.1.", log);
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), app + ".aup")));
            Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), app + ".aupl")));
        }

        [Fact]
        public void FailingPreBuildScriptExitsWithItsErrorAndNothingIsPublishedOrLogged()
        {
            // The script exits with 3, but the command exits with 1 and reports the script's own
            // code only in its message.
            Guid app = mServer.Put(Files + "<PreBuildScript>echo preparing; exit 3</PreBuildScript>");

            var (exitCode, output) = ServerFixture.Build(app, "1.0");

            Assert.Equal(1, exitCode);
            Assert.Contains("Error: Run pre-build script: the script exited with code 3.", output);
            Assert.False(Directory.Exists(updates(app)));
            Assert.False(File.Exists(Path.Combine(mServer.Data, app.ToString(), "Project.aupl")));
        }

        private string updates(Guid app) => Path.Combine(mServer.Data, app.ToString(), "Updates");

        private UpdateList published(Guid app) => UpdateList.Read(mServer.Address + "updates/" + app);

        private string uploadedLog(Guid app)
        {
            using ZipArchive zip = ZipFile.OpenRead(Path.Combine(mServer.Data, app.ToString(), "Project.aupl"));
            // Joins every entry named Log.txt, wherever it sits in the log archive.
            return string.Concat(zip.Entries.Where(e => e.Name == "Log.txt").Select(e => new StreamReader(e.Open(), Encoding.UTF8).ReadToEnd()));
        }
    }

    /// <summary>A custom action: writes its Text setting to marker.txt.</summary>
    public class MarkerAction : UpdateAction
    {
        public override void Apply(ZipArchive package, string prefix, string applicationDirectory)
        {
            // Settings["Text"] is the value of the action's Setting element named Text.
            File.WriteAllText(Path.Combine(applicationDirectory, "marker.txt"), Settings["Text"]);
        }
    }
}
