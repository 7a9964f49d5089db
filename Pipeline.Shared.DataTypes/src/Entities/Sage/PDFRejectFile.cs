/*
 * Pairs a file name with the file's raw bytes as one serializable object, so a rejected PDF
 * travels whole. Neither member has an initializer, so both start null.
 */
using System.Diagnostics.CodeAnalysis;
using System.IO.Compression;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Web;
using System.Xml.XPath;

namespace Pipeline.Shared.DataTypes.Entities.Sage
{
    [DataContract(Namespace = "")]
    public class PDFRejectFile
    {
        [DataMember]
        public string FileName { get; set; }

        [DataMember]
        public byte[] FileContent { get; set; }
    }
}
