/*
 * Result of a reject-file call, made of a success flag, message and details text, and an optional
 * untyped payload.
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
    public class RejectFileResponse
    {
        [DataMember]
        public string Message { get; set; }

        [DataMember]
        public string Details { get; set; }

        [DataMember]
        public bool IsSuccess { get; set; }

        /// <summary>
        /// Declared as object, so the serializer must know whatever runtime type is stored here, or
        /// serialization fails.
        /// </summary>
        [DataMember]
        public object Data { get; set; }
    }
}
