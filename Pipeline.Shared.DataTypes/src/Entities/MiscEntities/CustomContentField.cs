/*
 * WCF data contract describing one custom content field: its id, title, description, tag, type
 * ids, sort order, required flag and string value. The ids use the small types Int16 and Byte, so
 * values above 32767 or 255 do not fit.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities.MiscEntities
{
    [DataContract(Namespace = "")]
    public class CustomContentField
    {
        [DataMember]
        public Int16 Id { get; set; }

        [DataMember]
        public String Title { get; set; }

        [DataMember]
        public String Description { get; set; }

        [DataMember]
        public String TagValue { get; set; }

        [DataMember]
        public Byte CustomContentFieldTypes_Id { get; set; }

        [DataMember]
        public Byte CustomContentTypes_Id { get; set; }

        [DataMember]
        public int CustomContentTypesSortOrder_Id { get; set; }

        [DataMember]
        public Boolean IsRequired { get; set; }

        [DataMember]
        public string Value { get; set; }
    }
}
