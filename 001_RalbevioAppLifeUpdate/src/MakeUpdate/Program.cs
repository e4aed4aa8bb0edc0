/*
 * Entry point: it installs an assembly resolver, applies an Aspose.Words license read from an
 * embedded resource, and returns ProjectBuilder's result as the exit code. The resolver redirects
 * three library assemblies to a PublicAssemblies folder beside the executable's directory. A
 * per-thread guard keeps the resolver from re-entering itself while one of those assemblies is
 * loading.
 */
using Aspose.Words;
using System;
using System.Globalization;
using System.IO;
using System.Reflection;

namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// The command-line interface for MakeUpdate.
    /// </summary>
    internal class Program
    {
        /// <summary>
        /// Each thread gets its own guard, which is set only while Assembly.Load runs inside the
        /// resolver.
        /// </summary>
        [ThreadStatic]
        private static AssemblyName mCurrentlyLoadingName;

        /// <summary>
        /// CLI entry point.
        /// </summary>
        internal static int Main(string[] args)
        {
            // Attached first, so loads later in this run can go through it.
            AppDomain.CurrentDomain.AssemblyResolve += AppDomain_AssemblyResolve;
            {
                Aspose.Words.License license = new License();
                using (Stream reportingStream = typeof(Program).Assembly.GetManifestResourceStream("Ralbevio.AppLife.Update.MakeUpdateCmd.Aspose.Words.lic"))
                {
                    license.SetLicense(reportingStream);
                }
            }
            var builder = new ProjectBuilder();
            return builder.Process(args);

        }

        /// <summary>
        /// Names are checked by ordinal prefix. The Design assembly is tested before the Core one,
        /// because the shorter Core prefix would also match it. Any other name returns null,
        /// leaving resolution to the runtime.
        /// </summary>
        internal static Assembly AppDomain_AssemblyResolve(object sender, ResolveEventArgs e)
        {
            if (e.Name.StartsWith("Ralbevio.AppLife.Update.Controller", StringComparison.Ordinal))
            {
                // The path goes up one level from the executable's directory and then into the
                // PublicAssemblies folder.
                return loadAssemblyByName(new AssemblyName(e.Name)
                {
                    CodeBase = Path.GetFullPath(string.Format(CultureInfo.InvariantCulture, @"{0}\..\PublicAssemblies\Ralbevio.AppLife.Update.Controller.dll", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)))
                });
            }
            else if (e.Name.StartsWith("Ralbevio.AppLife.Update.Engine.Core.Design", StringComparison.Ordinal))
            {
                return loadAssemblyByName(new AssemblyName(e.Name)
                {
                    CodeBase = Path.GetFullPath(string.Format(CultureInfo.InvariantCulture, @"{0}\..\PublicAssemblies\Ralbevio.AppLife.Update.Engine.Core.Design.dll", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)))
                });
            }
            else if (e.Name.StartsWith("Ralbevio.AppLife.Update.Engine.Core", StringComparison.Ordinal))
            {
                return loadAssemblyByName(new AssemblyName(e.Name)
                {
                    CodeBase = Path.GetFullPath(string.Format(CultureInfo.InvariantCulture, @"{0}\..\PublicAssemblies\Ralbevio.AppLife.Update.Engine.Core.dll", Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)))
                });
            }
            return null;
        }

        private static Assembly loadAssemblyByName(AssemblyName name)
        {
            Assembly assembly;

            // Loading is skipped, returning null, when an assembly with the same full name or code
            // base is already loading on this thread. This stops the resolver from recursing if
            // Assembly.Load raises the event again.
            if ((mCurrentlyLoadingName == null)
                || ((mCurrentlyLoadingName.FullName != name.FullName)
                    && (mCurrentlyLoadingName.CodeBase != name.CodeBase)))
            {
                try
                {
                    mCurrentlyLoadingName = name;
                    assembly = Assembly.Load(name);
                }
                finally
                {
                    // The finally block clears the guard even when Load throws, so one failure
                    // does not block later attempts.
                    mCurrentlyLoadingName = null;
                }
            }
            else
            {
                return null;
            }

            return assembly;
        }

    }
}
