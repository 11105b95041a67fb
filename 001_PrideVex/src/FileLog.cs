/*
 * Writes log lines to one text file per day without making callers wait on disk access. FileLog
 * prefixes each line with its trace level and hands it to FileLogWriter, which stamps it with time
 * and thread id and puts it on a concurrent queue. One background thread wakes on a signal or
 * every five seconds, moves to a new dated file when the day changes, purges files past the
 * archive limit and appends queued entries. Entries it cannot write go to a companion file with an
 * "e" after the date, and failures there reach only Trace.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;

namespace PrideVex
{
    class FileLogWriter : IDisposable
    {
        /// <summary>
        /// Set by Close and read by both QueueLine and the writer thread; once true, new lines are
        /// refused and the writer drains the queue and exits.
        /// </summary>
        private bool _closing;
        private readonly ConcurrentQueue<FileLogWriterEntry> _lines;
        private Thread _logWriter;
        private string _logFileName;
        private string _emergencyLogFileName;
        private readonly string _logFileFolder;
        private readonly string _logFileNamePrefix;
        private readonly int _archiveDays;
        private readonly AutoResetEvent _signalDataQueued;
        private DateTime _currentDate;

        public FileLogWriter(string logFileFolder, string logFileNamePrefix, int archiveDays)
        {
            _lines = new ConcurrentQueue<FileLogWriterEntry>();
            _logFileFolder = logFileFolder;
            _logFileNamePrefix = logFileNamePrefix;
            _archiveDays = archiveDays;
            _signalDataQueued = new AutoResetEvent(false);

            // A background thread does not keep the process alive, so lines still queued when the
            // process ends without Close may never reach the file.
            _logWriter = new Thread(LogWriterLoop) { IsBackground = true, Priority = ThreadPriority.BelowNormal, Name = string.Format("Log Writer {0}", logFileFolder) };
            _logWriter.Start();
        }

        public void Dispose()
        {
            this.Close();
        }

        public bool TraceWrite { get; set; }

        public string LogFileName
        {
            get { return _logFileName; }
        }

        /// <summary>
        /// The flag is set before the signal so the woken thread sees it, and Join then waits until
        /// the writer has drained the remaining queue and returned.
        /// </summary>
        public void Close()
        {
            _closing = true;
            _signalDataQueued.Set();
            if (_logWriter != null)
            {
                _logWriter.Join();
            }
            _logWriter = null;
        }

        /// <summary>
        /// The entry records the caller's time and thread id here, not when it is written; a single
        /// thread drains the FIFO queue, so file order matches queue order.
        /// </summary>
        internal void QueueLine(string line)
        {
            if (_closing)
            {
                throw new InvalidOperationException("Log writer is closing.");
            }
            try
            {
                _lines.Enqueue(new FileLogWriterEntry(line));
                _signalDataQueued.Set();
            }
            catch (Exception e)
            {
                WriteEmergencyLine(string.Format("Failed to enqueue entry = {0} ({1})", line, e.Message));
            }
        }

        private void LogWriterLoop()
        {
            try
            {
                while(true)
                { 
                    try
                    {
                        // Runs on the first pass, because the date starts at its default value,
                        // and again after midnight: both file names move to the new date before
                        // old files are purged, so the purge's own notes land in the new file.
                        if (DateTime.Now.Date != _currentDate)
                        {
                            _logFileName = GenerateFilePath(DateTime.Now.Date.ToString("yyyy-MM-dd"));
                            _emergencyLogFileName = GenerateFilePath(DateTime.Now.Date.ToString("yyyy-MM-dd") + "e");
                            try
                            {
                                CheckOldLogs("????-??-??");
                                CheckOldLogs("????-??-??e");
                            }
                            catch (Exception exception)
                            {
                                WriteEmergencyLine(exception.ToString());
                            }
                            _currentDate = DateTime.Now.Date;

                            var entryAssembly = "0.0.0.0";
                            var fileVersionInfo = Assembly.GetEntryAssembly();
                            if (fileVersionInfo != null)
                            {
                                entryAssembly = fileVersionInfo.GetName().Version.ToString();
                            }

                            var logEntry = new FileLogWriterEntry(string.Format("Application Version: {0},  OS: {1}", entryAssembly, Environment.OSVersion));
                            WriteEntry(logEntry);
                        }

                        while (_lines.Count > 0)
                        {
                            FileLogWriterEntry line;
                            _lines.TryDequeue(out line);
                            WriteEntry(line);
                        }
                    }
                    catch (Exception exception)
                    {
                        WriteEmergencyLine(exception.ToString());
                    }

                    // The closing check comes after the normal drain and drains once more, picking
                    // up lines queued between the two.
                    if (_closing)
                    {
                        FileLogWriterEntry remaining;
                        while (_lines.TryDequeue(out remaining))
                        {
                            WriteEntry(remaining);
                        }
                        return;
                    }
                    // The timeout lets the loop notice a date change even when nothing is logged,
                    // and a Set arriving while the thread is busy stays latched, so the next wait
                    // returns at once.
                    _signalDataQueued.WaitOne(5000);
                }
            }
            catch(Exception exception)
            {
                WriteEmergencyLine(exception.ToString());
            }
        }

        /// <summary>
        /// Formats one entry as time, four-digit thread id and text, for example "14:03:07.125 -
        /// 0012 - Info       - started"; each further line of a multi-line text goes on its own
        /// line behind a fixed run of spaces.
        /// </summary>
        private void WriteEntry(FileLogWriterEntry entry)
        {
            var textLines = entry.Line.Split(new[] { Environment.NewLine }, StringSplitOptions.None);
            StringBuilder sb = new StringBuilder(100);
            sb.AppendFormat("{0:HH:mm:ss.fff} - ", entry.Time);
            sb.AppendFormat("{0:0000} - ", entry.ThreadId);
            sb.AppendLine(textLines[0]);
            for (int i = 1; i < textLines.Length; i++)
            {
                sb.AppendLine(string.Format("                                                {0}", textLines[i]));
            }
            string line = sb.ToString();
            try
            {
                if (TraceWrite)
                {
                    Trace.Write(line);
                }
                File.AppendAllText(_logFileName, line);
            }
            catch (Exception exception)
            {
                Trace.WriteLine(string.Format("Failed to write to {0} - {1}", _logFileName, exception.Message));
                sb.AppendFormat(" ({0})", exception.Message);
                sb.AppendLine();
                WriteEmergencyLine(line.TrimEnd(new[] { '\r', '\n' }));
            }
        }

        /// <summary>
        /// Last resort for errors inside the writer; if this append also fails, the message goes
        /// only to Trace.
        /// </summary>
        private void WriteEmergencyLine(string text)
        {
            try
            {
                File.AppendAllText(_emergencyLogFileName, string.Format("{0}\r\n", text));
            }
            catch (Exception exception)
            {
                Trace.WriteLine(string.Format("Failed to write to {0} - {1}", _emergencyLogFileName, exception.Message));
            }
        }

        private void CheckOldLogs(string searchPattern)
        {
            foreach (var file in Directory.GetFiles(_logFileFolder, GenerateFilename(searchPattern)))
            {
                // The pattern and ".log" end the name, so stepping back over both lands on the
                // date; the ten characters taken hold only the date, because the "e" of emergency
                // files lies past them. Names that fail to parse are kept.
                var start = file.Length - searchPattern.Length - 4;
                DateTime logDate;
                if (DateTime.TryParse(file.Substring(start, 10), out logDate))
                {
                    // Age runs from midnight of the file's date to now, so with archiveDays 7 a
                    // file is deleted once more than seven whole days have passed since that date
                    // began.
                    if ((DateTime.Now - logDate).TotalDays > _archiveDays)
                    {
                        WriteEntry(new FileLogWriterEntry("           - Deleting log file " + file));
                        File.Delete(file);
                    }
                }
            }
        }

        private string GenerateFilePath(string datePart)
        {
            return string.Format(@"{0}\{1}", _logFileFolder, GenerateFilename(datePart));
        }

        private string GenerateFilename(string datePart)
        {
            return string.Format("{0}{1}.log", _logFileNamePrefix, datePart);
        }
    }

    /// <summary>
    /// Captures the moment and the managed thread id of the call that queued the line, which
    /// WriteEntry prints instead of the time of writing.
    /// </summary>
    class FileLogWriterEntry
    {
        public FileLogWriterEntry(string line)
        {
            Time = DateTime.Now;
            Line = line;
            ThreadId = Thread.CurrentThread.ManagedThreadId;
        }

        public string Line { get; set; }

        public DateTime Time { get; set; }

        public int ThreadId { get; set; }
    }

    public class FileLog : IDisposable
    {
        private FileLogWriter _fileLogWriter;

        /// <summary>
        /// Creates the writer, which starts its thread at once, and queues a blank line and a
        /// banner so each session stands apart within the shared daily file.
        /// </summary>
        public FileLog(string path, string fnMask, int archiveDays)
        {
            LogFileFolder = path;
            _fileLogWriter = new FileLogWriter(path, fnMask, archiveDays);
            _fileLogWriter.QueueLine("");
            _fileLogWriter.QueueLine("Log started");
            _fileLogWriter.QueueLine("===========");
        }

        public void Dispose()
        {
            this.Close();
        }

        public bool TraceWrite
        {
            get { return _fileLogWriter.TraceWrite; }
            set { _fileLogWriter.TraceWrite = value; }
        }

        public string LogFileFolder { get; private set; }

        public string LogFileName
        {
            get { return _fileLogWriter.LogFileName; }
        }

        /// <summary>
        /// The level name is padded to ten characters so the text after it lines up; if the writer
        /// is closing or already closed, the resulting exception is reported only through Trace.
        /// </summary>
        public void WriteLine(string text, TraceLevel level)
        {
            try
            {
                _fileLogWriter.QueueLine(level.ToString().PadRight(10) + " - " + text);
            }
            catch (Exception exception)
            {
                if (_fileLogWriter == null)
                {
                    Trace.WriteLine(string.Format("FileLogWriter is closed - failed to write '{0}'", text));
                }
                else
                {
                    Trace.WriteLine("FileLog.WriteLine - " + exception.Message);
                }
            }
        }

        public void WriteLine(string text)
        {
            WriteLine(text, TraceLevel.Info);
        }

        public void WriteLine(string format, string[] args)
        {
            WriteLine(string.Format(format, args), TraceLevel.Info);
        }

        /// <summary>
        /// A second call returns at once because the writer is nulled; the end banner is queued
        /// before the writer's Close so its final drain still writes it.
        /// </summary>
        public void Close()
        {
            if (_fileLogWriter == null)
            {
                return;
            }

            _fileLogWriter.QueueLine("=========");
            _fileLogWriter.QueueLine("Log ended");
            _fileLogWriter.QueueLine("");
            _fileLogWriter.Close();
            _fileLogWriter = null;
        }
    }
}
