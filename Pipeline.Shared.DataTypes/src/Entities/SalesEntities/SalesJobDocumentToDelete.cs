/*
 * Names a job document to delete by its document id and job id. With EmitDefaultValue = true, both
 * ids are written even when they are 0.
 */
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities.SalesEntities
{
    [DataContract(Namespace = "")]
    public class SalesJobDocumentToDelete
    { 
        [DataMember(EmitDefaultValue = true)]
        public int DocumentId { get; set; }

        [DataMember(EmitDefaultValue = true)]
        public int JobId { get; set; }

    }
}
