using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using XScreenCloud.DTO;

namespace Core.Tools
{
    /// <summary>
    /// Collects lines from the local log files for remote diagnostics, filtered by the loggers, levels and time ranges that were requested.
    /// </summary>
    public class Logging
    {
        #region Public NON-STATIC Members

        public static VelroTo.Common.SwitchLog Log = new VelroTo.Common.SwitchLog("Log2Cloud");

        /// <summary>
        /// This attempts to locate and identify all relevant logs
        /// </summary>
        /// <returns></returns>
        public static List<LoggingLineDTO> GetLogs(ClientLogRequestDetailsDTO logsRequested)
        {
            // Lines older than this time are skipped, so the server only gets lines it has not
            // already received.
            DateTime? lastReceived = logsRequested.LastLogReceived;
            // Only top-level *.log files in the shared application data folder are read; a missing
            // folder throws here, back to the caller.
            string[] logfiles = Directory.GetFiles(Path.Combine(System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"VelroTo\XScreen2"), "*.log", SearchOption.TopDirectoryOnly);
            // Sorting by path makes files named by date come out in date order.
            Array.Sort(logfiles);

            return ProcessAllLogs(logfiles, logsRequested.LogsRequested, lastReceived);
        }

        private static List<LoggingLineDTO> ProcessAllLogs(string[] logFilePaths, List<ClientLogRequestDescDTO> loggingLevels, DateTime? lastLogServerReceived)
        {
            List<LoggingLineDTO> allLogs = new List<LoggingLineDTO>();

            // One failing file stops the loop, but the lines already gathered are still returned.
            try
            {
                foreach (string file in logFilePaths)
                {
                    IList<LoggingLineDTO> fileLogs = ProcessLogFile(file, loggingLevels, lastLogServerReceived);
                    allLogs.AddRange(fileLogs);
                }
            }
            catch (Exception ex)
            {
                Log.WriteWarning("Failed to send logs to server. Error: " + ex.Message.ToString());
            }

            return allLogs;
        }

        /// <summary>
        /// Goes through a log file, extracts the dates that are required using the statements and converts the log lines to log requests
        /// </summary>
        /// <param name="logFilePath"></param>
        /// <param name="loggingLevels"></param>
        /// <returns></returns>
        public static IList<LoggingLineDTO> ProcessLogFile(string logFilePath, List<ClientLogRequestDescDTO> loggingLevels, DateTime? lastLogServerReceived = null)
        {
            List<LoggingLineDTO> allLogs = new List<LoggingLineDTO>();

            List<LoggingLineDTO> fileLogs = new List<LoggingLineDTO>();
            // The substring keeps the leading backslash; the later parse does not depend on it
            // because it searches for "XScreen2".
            int indexOfLastSlash = logFilePath.LastIndexOf(@"\");
            string fileName = logFilePath.Substring(indexOfLastSlash);

            int failed = 0;
            int linesMerged = 0;

            // The file date is the text after the last "XScreen2" in the name; files without that
            // text are skipped entirely.
            int indexOfDate = fileName.LastIndexOf("XScreen2");
            if (indexOfDate > -1)
            {
                // 8 is the length of "XScreen2", so the substring starts just after it.
                string dateString = fileName.Substring(indexOfDate + 8).Replace(".log", "").Trim();

                DateTime fileDate;
                // Whole files dated before the last received day are skipped without being read;
                // the time filter in LogRequired handles the rest.
                if (DateTime.TryParse(dateString, out fileDate) && (lastLogServerReceived == null || lastLogServerReceived == null || fileDate.Date.CompareTo(((DateTime)lastLogServerReceived).Date) >= 0))
                {
                    // Read while the program's log writer may append to the same file: sharing
                    // write access keeps its lines from being turned away while the file is read.
                    var read = new List<string>();
                    using (var reader = new StreamReader(new FileStream(logFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
                    {
                        string text;
                        while ((text = reader.ReadLine()) != null)
                            read.Add(text);
                    }
                    string[] lines = read.ToArray();

                    int count = lines.Length;
                    for (int l = 0; l < lines.Length; l++)
                    {
                        string line = lines[l];

                        LoggingLineDTO desc;

                        if (ParseLogLine(dateString, line, out desc))
                        {
                            if (LogRequired(desc, loggingLevels, lastLogServerReceived))
                            {
                                bool foundFieldFollowUp = false;

                                string fieldsToFollow = line;
                                int followingfields = 0;
                                // Following lines that start with a space are joined onto the
                                // current line so a multi-line entry becomes one DTO; the end of
                                // the file ends an entry as the next entry's line does.
                                for (int l2 = l + 1; l2 <= lines.Length; l2++)
                                {
                                    string followingLine = l2 < lines.Length ? lines[l2] : "";
                                    // Lines starting with a space continue the previous log line
                                    if (followingLine.StartsWith(" "))
                                    {
                                        fieldsToFollow += followingLine;
                                        followingfields++;
                                        continue;
                                    }
                                    // Otherwise
                                    var expanded = new LoggingLineDTO();
                                    // The merged text is only used when there were continuation
                                    // lines and it parses again; otherwise the single parsed line
                                    // is kept.
                                    if ((followingfields > 0) &&
                                        ParseLogLine(dateString, fieldsToFollow, out expanded))
                                    {
                                        foundFieldFollowUp = true;
                                        // And add what weve found so far
                                        allLogs.Add(expanded);
                                        fileLogs.Add(expanded);
                                        // Skips the merged continuation lines so they are not
                                        // parsed again as entries of their own.
                                        l += followingfields;
                                        linesMerged += followingfields;
                                    }
                                    // Scanning stops at the first line without a leading space,
                                    // whether or not the merge worked.
                                    break;
                                }
                                // If no continuation line follows, the single parsed line is
                                // added.
                                if (!foundFieldFollowUp)
                                    allLogs.Add(desc);
                            }
                        }
                        else
                        {
                            Log.WriteVerbose("Could not add line " + line);
                            failed++;
                        }
                    }
                }
            }
            return allLogs;
        }

        /// <summary>
        /// Determines if the log line should be sent based on the filters
        /// </summary>
        /// <param name="log"></param>
        /// <param name="loggingLevels"></param>
        /// <returns></returns>
        public static bool LogRequired(LoggingLineDTO log, List<ClientLogRequestDescDTO> loggingLevels, DateTime? lastLogServerReceived)
        {
            bool logRequired = false;
            //
            // we only want to send logs we havent already sent
            //
            if (lastLogServerReceived == null || ((DateTime)lastLogServerReceived).CompareTo(log.DateTimeUTC) <= 0)
            {
                // Only the first request for a logger counts if there are duplicates.
                var loggingMatch = loggingLevels.FirstOrDefault(level => level.Logger == log.Logger);
                if (loggingMatch != null)
                {
                    // With no time window, or inside it, the requested level applies; outside the
                    // window only Info and more severe lines are sent. A window with only one end
                    // set lets no line match it.
                    if (loggingMatch.LogStart == null && loggingMatch.LogUntil == null || (log.DateTimeUTC >= loggingMatch.LogStart && log.DateTimeUTC <= loggingMatch.LogUntil))
                        logRequired = (int)log.LoggingLevel <= (int)loggingMatch.LogLevel;
                    else
                        logRequired = (int)log.LoggingLevel <= (int)LoggingLevel.Info;
                }
                else
                //Send Unknown-category all the time
                    if (log.Logger == Logger.Unknown)
                    logRequired = true;
                else
                    logRequired = (int)log.LoggingLevel <= (int)LoggingLevel.Info;
            }

            return logRequired;
        }

        /// <summary>
        /// Converts the log line to the DTO that can be sent to the server for display and analysis
        /// 11:57:29.650 - 12 - DEBUG - Socket - Sockets/UdpClient.cs - 267 - Disposing Udp Client. Error:Task was cancelled.
        /// </summary>
        /// <param name="line"></param>
        /// <returns></returns>
        public static bool ParseLogLine(string dateString, string line, out LoggingLineDTO logDesc)
        {
            bool parseResult = false;
            logDesc = new LoggingLineDTO();
            try
            {
                // Splitting on '-' also splits a logger name or message that contains a hyphen;
                // only the first four parts are used as fields.
                string[] lineParts = line.Split(new char[] { '-' });

                if (lineParts.Length > 3)
                {
                    string hoursMins = lineParts[0].Trim();

                    DateTime logDate;

                    // The line holds only the time of day, so the date comes from the file name;
                    // the result is taken as local time before converting to UTC.
                    if (DateTime.TryParse(dateString + " " + hoursMins, out logDate))
                    {
                        logDesc.DateTimeUTC = logDate.ToUniversalTime();

                        int threadID = 0;
                        if (Int32.TryParse(lineParts[1].Trim(), out threadID))
                        {
                            logDesc.ThreadID = threadID;
                            LoggingLevel logLevel;
                            if (Enum.TryParse(lineParts[2].Trim(), out logLevel))
                            {
                                logDesc.LoggingLevel = logLevel;

                                // An unknown logger name is kept in the message text so it is not
                                // lost.
                                logDesc.Logger = ParseLogger(lineParts[3].Trim());
                                if (logDesc.Logger == Logger.Unknown)
                                    logDesc.Message = "Unknown Logger: " + lineParts[3].Trim();

                                // Adds one character for each of the four '-' delimiters to find
                                // where the message starts in the original line.
                                int startByte = lineParts[0].Length + lineParts[1].Length + lineParts[2].Length + lineParts[3].Length + 4;

                                logDesc.Message += line.Substring(startByte);

                                parseResult = true;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Log.WriteError(string.Format("Problem parsing line {0}. Error:{1}", line, ex.Message));
            }
            return parseResult;
        }

        /// <summary>
        /// Converts to the more readable label.
        /// </summary>
        /// <param name="loggerStr"></param>
        /// <returns></returns>
        public static Logger ParseLogger(string loggerStr)
        {
            // Names with spaces for which no plain space-stripped enum name is used are mapped
            // directly first.
            switch (loggerStr)
            {
                case "RTP In":
                    return Logger.AudioRtpIn;
                case "RTP Out":
                    return Logger.AudioRtpOut;
                case "Wave In":
                    return Logger.AudioWaveIn;
                case "Wave Out":
                    return Logger.AudioWaveOut;
                case "Livewire":
                    return Logger.Multicast;
            }

            // Otherwise spaces are removed and the text is matched against the enum names.
            loggerStr = loggerStr.Replace(" ", "");

            Logger logger;
            if (Enum.TryParse(loggerStr, out logger))
            {
                return logger;
            }

            return Logger.Unknown;
        }

        private void SendLogBatch()
        {
        }

        /// <summary>
        /// Saves the requested logging verbosity to the application configuration file and refreshes the trace switches.
        /// </summary>
        /// <param name="loggingRequired"></param>
        public static void SetLoggingVerbosity(List<ClientLogRequestDescDTO> loggingRequired)
        {
            try
            {
                // This edits the configuration file of the running executable on disk.
                string appConfig = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).FilePath;

                XDocument xmldoc = XDocument.Load(appConfig);
                XElement traceConfig = xmldoc.Descendants().FirstOrDefault(e => e.Name == "system.diagnostics");

                if (traceConfig != null)
                {
                    var switches = traceConfig.Descendants("add");

                    foreach (ClientLogRequestDescDTO logRequest in loggingRequired)
                    {
                        // Switch names are the lower-case logger names; a logger with no matching
                        // switch is ignored. An "add" element without a name attribute throws and
                        // ends the whole update.
                        var switchItem = switches.Where(d => d.Attribute("name").Value == logRequest.Logger.ToString().ToLower()).FirstOrDefault();
                        if (switchItem != null)
                        {
                            // The switch value is written as the numeric level.
                            switchItem.Attribute("value").Value = ((int)logRequest.LogLevel).ToString();
                        }
                    }
                }
                // Saves even when no system.diagnostics section was found.
                xmldoc.Save(appConfig);

                // Makes trace switches read the saved file again so the new levels apply without a
                // restart.
                System.Diagnostics.Trace.Refresh();
            }
            catch (Exception ex)
            {
                Log.WriteError(string.Format("Problem setting new logging values. Error {0} stack: {1}", ex.Message, ex.StackTrace));
            }
        }
        #endregion

        #region Private / Protected  NON-STATIC Members
        private static ConcurrentQueue<Tuple<bool, long>> sendLogQueue = new ConcurrentQueue<Tuple<bool, long>>();
        #endregion

    }
}
