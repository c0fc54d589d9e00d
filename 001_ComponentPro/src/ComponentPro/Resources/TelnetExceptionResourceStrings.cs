namespace ComponentPro.Resources
{
    /// <summary>
    /// Contains the resource strings used in Telnet exception class.
    /// </summary>
    static class TelnetExceptionResourceStrings
    {
        public const string CompactFrameworkNotSupported = "This version of ComponentPro Telnet does not support .NET Compact Framework. Please use the CF version.";
        /// <summary>
        /// Message for the exception that Connect throws when State is already Connected.
        /// </summary>
        public const string AlreadyConnected = "Already connected to the server.";
    }
}
