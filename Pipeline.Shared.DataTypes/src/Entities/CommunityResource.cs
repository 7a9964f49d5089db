/*
 * Serializable record of one file attached to a community: title, type id, priority, file name,
 * absolute path, directory and a Guid file key.
 */
using System;
using System.Runtime.Serialization;

namespace Pipeline.Shared.DataTypes.Entities
{
    [DataContract(Namespace = "")]
    public class CommunityResource
    {
        [DataMember]
        public int Id { get; set; }
        [DataMember]
        public int TypeId { get; set; }
        [DataMember]
        public string Title { get; set; }
        [DataMember]
        public string Filename { get; set; }
        [DataMember]
        public string AbsolutePath { get; set; }
        [DataMember]
        public string Directory { get; set; }
        [DataMember]
        public int Priority { get; set; }
        /// <summary>
        /// Holds the whole Community object rather than an id, so serializing a resource also
        /// writes that community's data members.
        /// </summary>
        [DataMember]
        public Community Community { get; set; }
        [DataMember]
        public Guid File_Id { get; set; }
    }
}
