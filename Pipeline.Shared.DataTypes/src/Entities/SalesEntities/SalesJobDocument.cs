/*
 * Pairs a files GUID with the document content held in a string named Base64EncodedFileBytes, so
 * binary data travels as text inside the contract.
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

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class SalesJobDocument
    {
        [DataMember]
        public Guid FilesId { get; set; }

        [DataMember]
        public string Base64EncodedFileBytes { get; set; }
    }
}
