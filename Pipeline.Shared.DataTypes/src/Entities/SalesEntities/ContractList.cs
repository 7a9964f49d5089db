/*
 * Request shape that names a scenario, the ids of the documents chosen for it, a CombineDocs flag
 * and the user name recorded as adding them. DocumentIds has no initializer and starts null.
 */
using System.Collections.Generic;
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
    public class ContractList
    {
        [DataMember]
        public int ScenarioId { get; set; }
        
        [DataMember]
        public List<int> DocumentIds { get; set; }

        [DataMember] 
        public bool CombineDocs { get; set; }

        [DataMember]
        public string UserNameAdded { get; set; }
    }
}
