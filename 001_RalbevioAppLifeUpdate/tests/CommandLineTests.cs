/*
 * Checks argument parsing and the failures that stop a project from loading. The tests compare the
 * output against MakeUpdateCmd's resource strings, so any change to the wording there changes
 * nothing here. Help exits with 0, and every error case exits with 1.
 */
using System;
using System.IO;
using Ralbevio.AppLife.Update.MakeUpdateCmd.Properties;
using Xunit;

namespace MakeUpdateCmd.Tests
{
    public class CommandLineTests : IClassFixture<ServerFixture>
    {
        private const string Files = ServerFixture.Files;
        private readonly ServerFixture mServer;
        private readonly string mFolder = ServerFixture.NewFolder();

        public CommandLineTests(ServerFixture server)
        {
            mServer = server;
        }

        [Theory]
        [InlineData("/?")]
        [InlineData("/help")]
        public void HelpPrintsHeaderAndHelp(string help)
        {
            var (exitCode, output) = ServerFixture.Run(help);

            Assert.Equal(0, exitCode);
            Assert.StartsWith(Resources.Output_First, output);
            Assert.Contains(Resources.Output_Help, output);
        }

        /// <summary>
        /// The cases are: too few arguments, an unknown switch, "all" mixed with a version, an
        /// unknown availability and an unknown elevation mode.
        /// </summary>
        [Theory]
        [InlineData("a", "b")]
        [InlineData("a", "b", "c", "/bogus")]
        [InlineData("a", "b", "c", "/targets:all,1.0")]
        [InlineData("a", "b", "c", "1.0", "/availability:sometimes")]
        [InlineData("a", "b", "c", "/forceelevation:high")]
        public void ArgumentErrorsPrintErrorThenHelp(params string[] args)
        {
            var (exitCode, output) = ServerFixture.Run(args);

            Assert.Equal(1, exitCode);
            Assert.Contains("Error: ", output);
            // The help text must come after the error, not before it.
            Assert.True(output.IndexOf(Resources.Output_Help, StringComparison.Ordinal) > output.IndexOf("Error: ", StringComparison.Ordinal));
        }

        [Fact]
        public void RefusedTokenFailsToRetrieveTheProject()
        {
            Guid app = mServer.Put(Files);

            // A fresh random token is not listed in Users.txt, so the server answers with 403.
            var (exitCode, output) = ServerFixture.Run(app.ToString(), "alice", Guid.NewGuid().ToString(), "1.0");

            Assert.Equal(1, exitCode);
            Assert.Contains("Failed to retrieve application from server.", output);
        }

        /// <summary>
        /// Format 5.0 is refused as older. A protected key pair fails with the same message whether
        /// the password is missing or wrong.
        /// </summary>
        [Theory]
        [InlineData("5.0", null, "1.0", "older version")]
        [InlineData("6.0", "secret", "1.0", "Passcode is wrong or not provided.")]
        [InlineData("6.0", "secret", "/keypairpassword:wrong", "Passcode is wrong or not provided.")]
        public void ProjectsThatCannotBeLoadedAreRefused(string formatVersion, string password, string argument, string error)
        {
            Guid app = mServer.Put(Files, password, formatVersion);

            var (exitCode, output) = ServerFixture.Build(app, "1.0", argument);

            Assert.Equal(1, exitCode);
            Assert.Contains(error, output);
        }

        [Fact]
        public void TheRightKeyPairPasswordOpensTheKeyPair()
        {
            Guid app = mServer.Put(Files + "<ActionBaseDirectory>" + mFolder + "</ActionBaseDirectory>", "secret");

            var (exitCode, output) = ServerFixture.Build(app, "1.1", "/keypairpassword:secret");

            Assert.Equal(0, exitCode);
            Assert.Contains("Set Key Pair Password to *********", output);
            // The password is echoed masked and never in clear.
            Assert.DoesNotContain("secret", output);
        }

        [Fact]
        public void AnActionWhoseTypeCannotBeResolvedIsReported()
        {
            Guid app = mServer.Put("<ActionList Name='Main'><Action Type='Custom.MissingAction'/></ActionList>");

            var (exitCode, output) = ServerFixture.Build(app, "1.0");

            Assert.Equal(1, exitCode);
            Assert.Contains(Resources.ActionReplacementError_Header, output);
            // The error names the action list and gives the action's 1-based position in it.
            Assert.Contains("Main, action 1: the action type 'Custom.MissingAction' could not be found.", output);
        }

        /// <summary>
        /// The cases are: Direct with no version, Direct with an unparsable version, and Linked
        /// with an explicit version.
        /// </summary>
        [Theory]
        [InlineData("Direct", new string[0], "ProjectVersionRequiredWhenDirect")]
        [InlineData("Direct", new[] { "1.x" }, "InvalidUpdateVersion")]
        [InlineData("Linked", new[] { "2.0" }, "CannotSpecifyVersionForLinkedProject")]
        public void VersionArgumentMustFitTheVersionMode(string mode, string[] version, string error)
        {
            Guid app = mServer.Put(Files + "<PublishVersionMode>" + mode + "</PublishVersionMode>");

            var (exitCode, output) = ServerFixture.Build(app, version);

            Assert.Equal(1, exitCode);
            // The expected text is looked up as the resource named "ArgumentException_" followed
            // by the case's error key.
            Assert.Contains(Resources.ResourceManager.GetString("ArgumentException_" + error), output);
        }
    }
}
