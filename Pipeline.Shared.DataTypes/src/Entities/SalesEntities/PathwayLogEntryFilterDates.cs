/*
 * Begin and end date pair that cannot change after construction, because BeginDate and EndDate
 * have only getters. The empty constructor leaves both at DateTime.MinValue. Nothing checks that
 * BeginDate falls before EndDate.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    public class PathwayLogEntryFilterDates
    {
        public PathwayLogEntryFilterDates()
        {
            this.BeginDate = default;
            this.EndDate = default;
        }

        public PathwayLogEntryFilterDates(DateTime beginDate, DateTime endDate)
        {
            this.BeginDate = beginDate;
            this.EndDate = endDate;
        }

        public DateTime BeginDate { get; }

        public DateTime EndDate { get; }
    }
}
