/*
 * Severity scale for log entries, running from Unknown up to Error.
 */
namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    public enum LogLevel
    {
        /// <summary>
        /// Zero, so an unset LogLevel field reads as Unknown.
        /// </summary>
        Unknown = 0,
        Information = 1,
        Warning = 2,
        Error = 3
    }
}
