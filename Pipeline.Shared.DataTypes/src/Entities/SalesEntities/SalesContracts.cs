/*
 * Serializable sales contract for one scenario. It holds its id, file name, creation and approval
 * times with the GUIDs of the users who created and approved it, a signed flag, a configuration
 * id, three include flags, a list of contract ids, and the ContractDocumentsToSalesContracts rows
 * that link its documents.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class SalesContracts
    {
        [DataMember]
        public int SalesContractsId { get; set; }

        [DataMember]
        public int ScenariosId { get; set; }

        [DataMember]
        public string FileName { get; set; }

        [DataMember]
        public DateTime DateCreated { get; set; }

        /// <summary>
        /// DateApproved and ApprovedByUser are not nullable, so unless they are set they hold
        /// DateTime.MinValue and Guid.Empty.
        /// </summary>
        [DataMember]
        public DateTime DateApproved { get; set; }

        [DataMember]
        public Guid CreatedByUser { get; set; }

        [DataMember]
        public Guid ApprovedByUser { get; set; }

        [DataMember]
        public bool IsSigned { get; set; }

        [DataMember]
        public int ConfigurationsId { get; set; }

        [DataMember]
        public bool IncludeStructural { get; set; }

        [DataMember]
        public bool IncludeDesign { get; set; }

        [DataMember]
        public bool IncludeCustom { get; set; }

        /// <summary>
        /// Holds plain int ids. This list and the one below have no initializer and start null.
        /// </summary>
        [DataMember]
        public List<int> ContractList { get; set; }

        [DataMember]
        public List<ContractDocumentsToSalesContracts> ContractDocumentsToSalesContracts { get; set; }
    }
}
