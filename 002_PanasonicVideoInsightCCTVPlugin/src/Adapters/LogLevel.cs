using IXLAVO.Integration.Util;

namespace Adapters
{
    /// <summary>The plug-in's log levels, written to the host's logger at its matching debug level.</summary>
    public enum LogLevel
    {
        Info = LoggingOracle.DebugLevels.Normal,
        DetailedInfo = LoggingOracle.DebugLevels.Detailed,
        Debug = LoggingOracle.DebugLevels.Verbose
    }

    public static class LogLevelExtensions
    {
        public static void Log(this LoggingOracle loggingOracle, LogLevel level, string message)
        {
            loggingOracle.LogInformation((LoggingOracle.DebugLevels)level, message);
        }
    }
}
