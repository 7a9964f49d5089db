/*
 * Resource attached to a selection: its id, type id and name, title, source string, priority,
 * owning selection id and a Guid file key.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class SelectionResource
    {
        [DataMember]
        public int Id { get; set; }

        /// <summary>
        /// Byte, so this field and Priority hold only values from 0 to 255.
        /// </summary>
        [DataMember]
        public byte ResourceTypeId { get; set; }

        [DataMember]
        public string ResourceTypeName { get; set; }

        [DataMember]
        public string Title { get; set; }

        [DataMember]
        public string Source { get; set; }

        [DataMember]
        public byte Priority { get; set; }

        [DataMember]
        public int SelectionId { get; set; }

        [DataMember]
        public Guid FileId { get; set; }
    }
}
