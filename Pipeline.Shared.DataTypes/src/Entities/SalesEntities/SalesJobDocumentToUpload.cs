/*
 * Upload request for one job document. It holds the extension, name, path, content as a Base64
 * string, creation and modification times, files GUID, description, document type id and job id.
 * Nothing is initialized, so strings start null and FilesId starts at Guid.Empty.
 */
using System;
using System.ComponentModel;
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
    public class SalesJobDocumentToUpload
    {
        [DataMember]
        public string DocumentExtension { get; set; }

        [DataMember]
        public string DocumentName { get; set; }

        [DataMember]
        public string DocumentPath { get; set; }

        [DataMember]
        public string Base64EncodedFileBytes { get; set; }

        [DataMember]
        public DateTime DateCreated { get; set; }

        [DataMember]
        public DateTime DateModified { get; set; }

        [DataMember]
        public Guid FilesId { get; set; }

        [DataMember]
        public string Description { get; set; }

        /// <summary>
        /// Held as int here, while SalesJobDocumentInformation carries the document type id as a
        /// short.
        /// </summary>
        [DataMember]
        public int DocumentTypeId { get; set; }

        [DataMember] 
        public int JobId { get; set; }
    }
}
