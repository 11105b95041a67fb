/*
 * Describes which logs are requested from a client. Each entry in the list names a Logger and a
 * LoggingLevel, with an optional start and end time, and the time of the last log received is kept
 * alongside the list.
 */
using System;
using System.Collections.Generic;

namespace XScreenCloud.DTO
{
    public class ClientLogRequestDetailsDTO
    {
        public DateTime? LastLogReceived
        {
            get;
            set;
        }

        public List<ClientLogRequestDescDTO> LogsRequested
        {
            get;
            set;
        }

        public ClientLogRequestDetailsDTO()
        {
            // The list starts empty so callers can add entries without a null check.
            LogsRequested = new List<ClientLogRequestDescDTO>();
        }
    }

    public class ClientLogRequestDescDTO
    {
        public Logger Logger
        {
            get;
            set;
        }

        public LoggingLevel LogLevel
        {
            get;
            set;
        }

        public DateTime? LogStart
        {
            get;
            set;
        }

        public DateTime? LogUntil
        {
            get;
            set;
        }

        public ClientLogRequestDescDTO()
        { }

        public ClientLogRequestDescDTO(Logger logger, LoggingLevel logLevel, DateTime? logStart, DateTime? logUntil)
        {
            Logger = logger;
            LogLevel = logLevel;
            LogStart = logStart;
            LogUntil = logUntil;
        }

        /// <summary>
        /// Leaves both time bounds null; the four-argument constructor is the one that sets them.
        /// </summary>
        public ClientLogRequestDescDTO(Logger logger, LoggingLevel logLevel)
        {
            Logger = logger;
            LogLevel = logLevel;
            LogStart = null;
            LogUntil = null;
        }
    }
}
