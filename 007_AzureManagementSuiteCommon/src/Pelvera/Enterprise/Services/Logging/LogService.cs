/*
 * Writes timestamped, tab-separated error lines to a log file. WriteToLog, which the other files
 * call, works under a static lock. It opens a Logger on ErrorLogFolderPath, or on
 * Product.CurrentPath when that is null or empty, appends one line to ARKWEAzureErrorLog.Log and
 * closes the writer again through CloseLogWriter. CreateLogWriter and CloseLogWriter manage the
 * single static writer and throw when it already exists or is missing. Logger owns the file
 * stream, adds a header block when it creates a new file, and closes and reopens the file once its
 * running character count reaches a limit.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;

namespace Pelvera.Enterprise.Services.Logging
{
    public sealed class LogService
    {
        public static string ErrorLogFolderPath;

        /// <summary>
        /// This field is public and static, so any code can replace it. CreateLogWriter and
        /// WriteToLog both treat a non-null value as a writer that is already in use.
        /// </summary>
        public static ILogWriter _logWriter = null;

        private static readonly object _writeLock = new object();

        public static ILogWriter ActiveLogWriter
        {
            get { return _logWriter; }
        }

        /// <summary>
        /// This function is used to CreateLogWriter.
        /// </summary>
        public static void CreateLogWriter(string path, string name, IDictionary<string, string> logHeaders)
        {
            // Only one writer can exist at a time. A second call with no CloseLogWriter in between
            // throws ApplicationException.
            if (_logWriter != null)
            {
                throw new ApplicationException("Log writer has been created already");
            }

            _logWriter = new Logger(path, name, logHeaders);
        }

        public static void CloseLogWriter()
        {
            if (_logWriter == null)
            {
                throw new ApplicationException("No log writer is available to close");
            }
            else
            {
                // Dispose closes the file, and setting the field to null lets the next
                // CreateLogWriter or WriteToLog open a new Logger.
                _logWriter.Dispose();
                _logWriter = null;
            }
        }

        /// <summary>
        /// The messages are joined with tabs. For example, ("FileCache", "Clear", "a", "b") logs
        /// module FileCache, method Clear and the message "a\tb".
        /// </summary>
        public static void WriteToLog(string moduleName, string methodName, params string[] messages)
        {
            string errorLogFolderPath = "";
            if(string.IsNullOrEmpty(ErrorLogFolderPath))
            {
                errorLogFolderPath = Azure_Management_Suite_Common.Product.CurrentPath("", true);
            }
            else
            {
                errorLogFolderPath = ErrorLogFolderPath;
            }
            string logFileName = "ARKWEAzureErrorLog";
            // With null headers, a newly created log file starts with one blank line instead of
            // the header block.
            IDictionary<string, string> logHeaders = null;
            lock (_writeLock)
            {
                // A Logger is opened only when the static field is null. CloseLogWriter runs right
                // after the write and sets the field back to null, so no file handle stays open
                // between calls.
                if (_logWriter == null)
                {
                    // This check and creation run under a lock, so concurrent calls do not race
                    // on the static writer.
                    _logWriter = new Logger(errorLogFolderPath, logFileName, logHeaders);
                    _logWriter.WriteLine(moduleName, methodName, messages);
                    CloseLogWriter();
                }
            }
        }

        private sealed class Logger : ILogWriter, IDisposable
        {
            /// <summary>
            /// This per-instance lock guards WriteLine and Dispose. It is separate from the static
            /// lock in WriteToLog, so it also covers direct use through ActiveLogWriter.
            /// </summary>
            private object thisLock = new object();
            private string _logPath = "";
            private string _logName = "";
            private string _fileName = "";
            private string _completeClientLogPath = "";
            private IDictionary<string, string> _logHeaders = null;

            private FileStream _logStream = null;
            public StreamWriter _logWriter = null;
            private long _logWriterSize;
            /// <summary>
            /// This limit is compared with _logWriterSize, which counts the characters of written
            /// lines without their line breaks. 26214400 is 25 × 1024 × 1024.
            /// </summary>
            private long _maxSize = 26214400L;
            private StringBuilder _sb;

            internal Logger(string logPath, string logName, IDictionary<string, string> logHeaders)
            {
                _logPath = logPath;
                _logName = logName;
                _logHeaders = logHeaders;
                _sb = new StringBuilder(1024);

                CreateLog();
            }

            public string LogFilePath
            {
                get { return _completeClientLogPath; }
            }

            public void WriteLine(string moduleName, string methodName, params string[] messages)
            {
                lock (this.thisLock)
                {
                    if (_logWriter != null)
                    {
                        // A new Guid is created for each line here, while the overload below takes
                        // the caller's id instead.
                        WriteItemToLog(Guid.NewGuid(), moduleName, methodName, string.Join("\t", messages));
                    }
                }
            }

            public void WriteLine(Guid correlationId, string moduleName, string methodName, params string[] messages)
            {
                lock (this.thisLock)
                {
                    if (_logWriter != null)
                    {
                        WriteItemToLog(correlationId, moduleName, methodName, string.Join("\t", messages));
                    }
                }
            }

            public void Dispose()
            {
                lock (this.thisLock)
                {
                    CloseLog();
                }
            }

            private void CreateLog()
            {
                // Example: a path of logs and a name of ARKWEAzureErrorLog give
                // logs\ARKWEAzureErrorLog.Log. A path that already ends in a backslash produces a
                // doubled separator.
                _fileName = string.Format("{0}\\{1}.Log", _logPath, _logName);
                _completeClientLogPath = _fileName;

                // A new file is opened with CreateNew and FileShare.Read and gets the headers. An
                // existing file is opened in Append mode with FileShare.Write and gets no headers.
                // In both cases the size count restarts at 0, so it measures only what this stream
                // has written.
                if ((_logStream == null) && (!File.Exists(_fileName)))
                {
                    _logStream = new FileStream(_fileName, FileMode.CreateNew, FileAccess.Write, FileShare.Read);
                    _logWriter = new StreamWriter(_logStream);
                    _logWriterSize = 0;
                    WriteHeaders();
                }
                else
                {
                    _logStream = new FileStream(_fileName, FileMode.Append, FileAccess.Write, FileShare.Write);
                    _logWriter = new StreamWriter(_logStream);
                    _logWriterSize = 0;
                }
            }

            private void WriteHeaders()
            {
                if (_logWriter != null)
                {
                    if (_logHeaders == null)
                    {
                        _logWriter.WriteLine("");

                        _logWriter.Flush();
                    }
                    else
                    {
                        _logWriter.WriteLine(new string(' ', 24) + "Admin Report Kit for Windows Enterprise v9.0" + new string(' ', 1));
                        _logWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
                        _logWriter.WriteLine("Copyright © 1999-2019 Example Corp. All Rights Reserved.");
                        _logWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
                        foreach (KeyValuePair<string, string> logHeader in _logHeaders)
                        {
                            // Each header entry becomes a line such as #Key:\tValue, placed
                            // between the dashed separator lines.
                            _logWriter.WriteLine(string.Format("#{0}:\t{1}", logHeader.Key, logHeader.Value));
                        }
                        _logWriter.WriteLine("-----------------------------------------------------------------------------------------------------------");
                        _logWriter.WriteLine("");
                        _logWriter.Flush();
                    }
                }
            }

            private void CloseLog()
            {
                if (_logWriter != null)
                {
                    // The writer is closed before the stream under it so its buffer is flushed
                    // first. Both fields are set to null, so a second CloseLog does nothing and
                    // WriteLine stops writing.
                    _logWriter.Close();
                    _logWriter.Dispose();
                    _logWriter = null;
                }

                if (_logStream != null)
                {
                    _logStream.Close();
                    _logStream.Dispose();
                    _logStream = null;
                }
            }

            private void WriteItemToLog(Guid correlationId, string moduleName, string methodName, string message)
            {
                // Each line is the time as yyyy-MM-dd HH:mm:ss, then the module, the method and
                // the message, all separated by tabs.
                _sb.AppendFormat("{0:yyyy-MM-dd HH:mm:ss}\t{1}\t{2}\t{3}", DateTime.Now, moduleName, methodName, message);
                int itemSize = _sb.Length;
                _logWriterSize += itemSize;
                _logWriter.WriteLine(_sb.ToString());
                _logWriter.Flush();
                // itemSize is the length before WriteLine adds the line break. Clearing the
                // builder lets the next line reuse it without carrying over old text.
                _sb.Remove(0, itemSize);

                // The size is checked after every line, so the file is closed and reopened as soon
                // as the running count reaches _maxSize.
                CheckForSize();
            }

            private void CheckForSize()
            {
                if (_logWriterSize >= _maxSize)
                {
                    CloseLog();
                    CreateLog();
                }
            }
        }
    }
}
