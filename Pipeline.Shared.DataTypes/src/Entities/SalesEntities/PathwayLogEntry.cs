/*
 * Log record that holds a timestamp, a user GUID, a LogLevel, a class name, and message, data and
 * error text. Three constructors fill it: an empty one with neutral values, one that takes a
 * LogLevel, and one that takes the level as an int and casts it. All properties stay settable
 * afterward.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    public class PathwayLogEntry
    {
        /// <summary>
        /// Sets every text member to String.Empty rather than null, the user to Guid.Empty, the
        /// level to Unknown and TimeStamp to DateTime.MinValue.
        /// </summary>
        public PathwayLogEntry()
        {
            this.TimeStamp = default;
            this.UserId = Guid.Empty;
            this.LogLevel = LogLevel.Unknown;
            this.ClassName = String.Empty;
            this.Message = String.Empty;
            this.Data = String.Empty;
            this.Error = String.Empty;
        }

        /// <summary>
        /// Copies the arguments as given, with no null replacement, so a null message or error
        /// stays null, unlike with the empty constructor.
        /// </summary>
        public PathwayLogEntry(DateTime timeStamp, Guid userId, LogLevel logLevel, string className, string message, string data, string error)
        {
            this.TimeStamp = timeStamp;
            this.UserId = userId;
            this.LogLevel = logLevel;
            this.ClassName = className;
            this.Message = message;
            this.Data = data;
            this.Error = error;
        }

        // Constructor taking the log level as an int.
        public PathwayLogEntry(DateTime timeStamp, Guid userId, int logLevel, string className, string message, string data, string error)
        {
            this.TimeStamp = timeStamp;
            this.UserId = userId;
            // A plain cast with no check here, so the number must match the LogLevel value the
            // caller means, for example a level read back as an integer.
            this.LogLevel = (LogLevel)logLevel;
            this.ClassName = className;
            this.Message = message;
            this.Data = data;
            this.Error = error;
        }

        public DateTime TimeStamp { get; set; }

        public Guid UserId { get; set; }

        public LogLevel LogLevel { get; set; }

        public string ClassName { get; set; }

        public string Message { get; set; }

        public string Data { get; set; }

        public string Error { get; set; }
    }
}
