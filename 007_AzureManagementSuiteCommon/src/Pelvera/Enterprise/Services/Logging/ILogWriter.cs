using System;

namespace Pelvera.Enterprise.Services.Logging
{
    /// <summary>
    /// Implements the various methods associated to the log files.
    /// </summary>
    public interface ILogWriter : IDisposable
    {
        /// <summary>
        /// Gets the log file location.
        /// </summary>
        string LogFilePath { get; }

        /// <summary>
        /// Writes a log entry to the log file.
        /// </summary>
        /// <param name="moduleName">Source of the log entry.</param>
        /// <param name="methodName">Method in which the log entry is created.</param>
        /// <param name="messages">Log Messages.</param>
        void WriteLine(string moduleName, string methodName, params string[] messages);

        /// <summary>
        /// Writes a log entry to the log file.
        /// </summary>
        /// <param name="correlationId">Log Entry Correlation Id.</param>
        /// <param name="moduleName">Source of the log entry.</param>
        /// <param name="methodName">Method in which the log entry is created.</param>
        /// <param name="messages">Log Messages.</param>
        void WriteLine(Guid correlationId, string moduleName, string methodName, params string[] messages);

    }
}
