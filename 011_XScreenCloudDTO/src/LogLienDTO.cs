/*
 * Defines the log levels and logger sources, plus a one-line text format for log entries.
 * LoggingLineDTO.Serialise writes the timestamp, thread ID, numeric level, numeric logger and
 * HTML-encoded message, separated by Splitter. LoggingLineTool.Deserialise reads such a line back
 * into a new LoggingLineDTO and reports success through its return value.
 */
using System;
using System.Net;
using System.Globalization;

namespace XScreenCloud.DTO
{
    /// <summary>
    /// Serialise writes these as numbers, so changing a value changes how existing lines read back.
    /// </summary>
    public enum LoggingLevel
    {
        Fatal = 0,
        Error = 1,
        Warning = 2,
        Info = 3,
        Verbose = 4
    }

    /// <summary>
    /// Also written as numbers by Serialise, so the explicit values must stay fixed for stored
    /// lines to parse as the same logger.
    /// </summary>
    public enum Logger
    {
        General = 0,
        VX = 1,
        VSET = 2,
        ASIO = 3,
        Audio = 4,
        AudioRtpIn = 5,
        AudioRtpOut = 6,
        AudioWaveIn = 7,
        AudioWaveOut = 8,
        Multicast = 9,
        CloudComms = 10,
        Log2Cloud = 11,
        Unknown = 12,
        TcpClient = 13,
        USBHeadset = 14, 
        AudioRtpInPacket = 15
    }

    public class LoggingLineTool
    {
        /// <summary>
        /// Fourteen digits of date and time, a dot, then three digits of milliseconds; Serialise
        /// and Deserialise share it.
        /// </summary>
        public const string LogDateTimeFormat = "yyyyMMddHHmmss.fff";
        public const string Splitter = "|&%";

        public bool Deserialise(string content, out LoggingLineDTO logDesc)
        {
            bool retval = false;
            logDesc = new LoggingLineDTO();
            if (!string.IsNullOrEmpty(content))
            {
                string[] splitter = { Splitter };
                // RemoveEmptyEntries drops empty fields, so a line must still have exactly five
                // non-empty parts after splitting.
                string[] splitString = content.Split(splitter, StringSplitOptions.RemoveEmptyEntries); 
                if (splitString != null && splitString.Length == 5)
                {
                    CultureInfo ci = CultureInfo.InvariantCulture;
                    DateTime dt;
                    if (DateTime.TryParseExact(splitString[0].Trim(), 
                                               LogDateTimeFormat,
                                               ci,
                                               DateTimeStyles.AssumeUniversal,
                                               out dt))
                    {
                        // AssumeUniversal without AdjustToUniversal yields a local-kind value, so
                        // ToUniversalTime turns it back into the UTC instant that was written.
                        logDesc.DateTimeUTC = dt.ToUniversalTime();
                        int threadID;
                        if (Int32.TryParse(splitString[1].Trim(), out threadID))
                        {
                            logDesc.ThreadID = threadID;
                            LoggingLevel ll;
                            if (Enum.TryParse(splitString[2].Trim(), out ll))
                            {
                                logDesc.LoggingLevel = ll;
                                Logger logger;
                                // An unknown logger does not fail the line: Logger keeps its
                                // default, General, and parsing still succeeds.
                                if (Enum.TryParse(splitString[3].Trim(), out logger))
                                {
                                    logDesc.Logger = logger;
                                }
                                // Trimming happens before decoding, so spaces produced by decoding
                                // are kept.
                                logDesc.Message = WebUtility.HtmlDecode(splitString[4].Trim()); 
                                retval = true; 
                            }
                        }
                    }
                }
            }
            // On false, logDesc is still a new object and may already hold the fields parsed
            // before the one that failed.
            return retval;
        }
    }

    public class LoggingLineDTO
    {
        public DateTime DateTimeUTC
        {
            get;
            set;
        }

        public int ThreadID
        {
            get;
            set;
        }
   
        public LoggingLevel LoggingLevel
        {
            get;
            set;
        }

        public Logger Logger
        {
            get;
            set;
        }

        public string Message
        {
            get;
            set;
        }

        public string Serialise()
        {
            // HtmlEncode turns '&' into an entity, so a message containing the splitter can no
            // longer break the line apart; Deserialise decodes it again.
            string serial = String.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}", LoggingLineTool.Splitter, DateTimeUTC.ToString(LoggingLineTool.LogDateTimeFormat), ThreadID, (int)LoggingLevel, (int)Logger, WebUtility.HtmlEncode(Message));
            return serial;
        }
    }
}
