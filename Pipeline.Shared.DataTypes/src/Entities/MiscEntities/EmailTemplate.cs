/*
 * WCF data contract for an email template with an Int32 id and string name, recipient, subject,
 * body and display name, serialized under an empty namespace.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.MiscEntities
{
    [DataContract(Namespace = "")]
    public class EmailTemplate
    {
        [DataMember]
        public Int32 Id { get; set; }

        [DataMember]
        public String Name { get; set; }

        [DataMember]
        public String To { get; set; }

        [DataMember]
        public String Body { get; set; }

        [DataMember]
        public String Subject { get; set; }

        [DataMember]
        public String DisplayName { get; set; }
    }
}
