namespace Ralbevio.AppLife.Update.MakeUpdate
{
    /// <summary>
    /// An enumeration defining the possible availability modes.  These should
    /// map 1 to 1 with TestMode
    /// </summary>
    internal enum Availability
    {
        /// <summary>
        /// Availability not defined yet.  This is a placeholder to indicate
        /// when the setting has not been defined.
        /// </summary>
        Unspecified,

        /// <summary>
        /// Normal availability.  The update is available to everyone.  This is normal operation.
        /// </summary>
        Normal,

        /// <summary>
        /// Limited availability (aka. test mode).  The update requires a "Code" in the XML update
        /// that matches one of the updates' test hashcodes.  This allows the publishers to tag
        /// specific machines to get this update.
        /// </summary>
        Limited
    }
}
