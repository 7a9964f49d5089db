/*
 * Metadata for one job document, with no file content. It holds the file GUID, document type id
 * and name, document and job ids, path, name, extension, creation and modification times, a
 * description and a downloadable flag.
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
    public class SalesJobDocumentInformation
    { 
        /// <summary>
        /// EmitDefaultValue = true, which is also the DataMember default, keeps each member in the
        /// output even when it holds 0, null, false or Guid.Empty. So every field appears in the
        /// serialized form.
        /// </summary>
        [DataMember(EmitDefaultValue = true)]
        public Guid DocumentFilesId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public short DocumentTypesId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DocumentTypesName { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public int DocumentsId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public int DocumentJobId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DocumentPath { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DocumentName { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DocumentExtension { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public DateTime DocumentDateCreated { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public DateTime DocumentDateModified { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public string DocumentDescription { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public bool DocumentIsDownloadable { get; set; }
    }
}
