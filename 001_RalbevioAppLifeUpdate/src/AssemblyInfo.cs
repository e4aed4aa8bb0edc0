using System.Reflection;
using System.Runtime.InteropServices;
using System.Security;

[assembly: AssemblyProduct("MakeUpdateCmd v6.0 ")]
[assembly: AssemblyTitle("MakeUpdateCmd")]
[assembly: ComVisible(false)]
[assembly: AssemblyCopyright("Copyright © 2005-2024 Example Software. All rights reserved.")]
[assembly: AssemblyVersion("6.0.0.113")]
[assembly: AssemblyFileVersion("6.0.0.113")]


namespace Ralbevio.AppLife.Update
{
    /// <summary>
    /// Various constants to help developers.
    /// These are not exposed as part of the Update Engine's public API because the
    /// web dependent code cannot be distributed as FullTrust applications (such as
    /// those developed with MakeUpdate).  Therefore, these constants are not intented
    /// to be referenced by end applications, but by things that target the publishing
    /// side, such as MakeUpdate or the Web development kit.
    /// </summary>
    /// <remarks>
    /// These are placed in their own static class so we don't risk polluting the namespace.
    /// </remarks>
    internal static class AssemblyInfo
    {
        /// <summary>
        /// The current update engine assembly version for Client applications (policy 6.0).
        /// </summary>
        public const string CurrentVersion = "6.0.0.113";

        /// <summary>
        /// This is the public key token calculated for all the update assemblies (late-bound).
        /// </summary>
        public const string PublicKeyToken = "28aeef7cc998407d";

        /// <summary>
        /// This is the public key calculated for all the update assemblies (late-bound)
        /// </summary>
        public const string PublicKey = "002400000480000094000000060200000024000052534131000400000100010093679691a4d8dfebd47976ff509ca18de09b2260c02c3c35773ea48dc489f66ff3ffc2679254978cecc378e3a79d3eaa0ba24418ab5b18cf0c25622875473f197b6403448a371c28c4aa6a5247b590921fb279fe784232ae26b4bce8644199f8da13fe0a6acacadc9cc13e83f80678c0b08e1fc600b1858b6de7e946f511d4bc";
    }
}
