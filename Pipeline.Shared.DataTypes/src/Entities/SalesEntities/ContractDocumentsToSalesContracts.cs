/*
 * Link row that ties a contract document, by its ContractsId, to a sales contract, by
 * SalesContractsId. It also holds its own id, a whole-job flag, the file name, the time the link
 * was added and the GUID of the user who added it. SalesContracts holds a list of these rows.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;
using Pipeline.Shared.DataTypes.Entities;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class ContractDocumentsToSalesContracts
    {
        [DataMember]
        public int ContractDocumentsToSalesContractsID { get; set; }
        [DataMember]
        public int SalesContractsId { get; set; }
        [DataMember]
        public bool IsWholeJob { get; set; }
        /// <summary>
        /// ContractsId is a short while the other ids here are int, so values above 32767 do not
        /// fit.
        /// </summary>
        [DataMember]
        public short ContractsId { get; set; }
        [DataMember]
        public string ContractDocumentsToSalesContractsFileName { get; set; }
        [DataMember]
        public DateTime ContractDocumentsToSalesContractsDateAdded { get; set; }
        [DataMember]
        public Guid ContractDocumentsToSalesContractsUserIdAdded { get; set; }
    }
}
